' Main player form: the constructor reads the player name, config file and portal URL from the
' command line, builds sidecar file paths next to the executable, and creates the update and
' report folders one level up. SetActivate switches modes by pairing a window layout (SetFSState)
' with the alive timer (StartStopAliveQueue), and can also enable or disable the task manager.
' Methods that touch the browser first move onto the UI thread, then navigate or run JavaScript in
' the embedded WebView2, passing string arguments as single-quoted literals. A timer handler
' rechecks the displays, reloads the page once they are complete again, and uploads item reports.
' Every public method catches its own exceptions and logs them through WriteError; the
' string-returning ones return the message instead.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form
    Public UploadConfigJSON As Boolean = False
    Public CDHost As String = "cd"
    Public cdpoURL As String = "https://cdpo.portal.example/initdevice.html"
    Public jwt As String = ""
    Public DCR As DCRStatusJSON = New DCRStatusJSON()

    ''' <summary>
    ''' Passed to SetAliveLabel each time StartStopAliveQueue changes the alive state.
    ''' </summary>
    Public PPC As Integer = 0
    Public F5C As Integer = 0
    Public MaxF5C As Integer = 1
    Public AliveTimer As New Timers.Timer
    Public Vpversion As String = ""
    Public Vwversion As String = ""
    Public Viversion As String = ""
    ''' <summary>
    ''' Starts True and is flipped only by SetFSState; its "toggle" branch reads it to choose a
    ''' direction.
    ''' </summary>
    Public IsFSMode As Boolean = True
    ''' <summary>
    ''' Kept equal to AliveTimer.Enabled, since StartStopAliveQueue always sets both together;
    ''' SetActivate's "toggle" reads this flag, not IsFSMode.
    ''' </summary>
    Public IsAliveMode As Boolean = False
    ''' <summary>
    ''' Reset to False on every call to StartStopAliveQueue, whatever its argument.
    ''' </summary>
    Public HasIsAlive As Boolean = False
    ''' <summary>
    ''' While False, CheckScreenTimer_tick polls CheckScreens and sets it back to True once the
    ''' result is "true".
    ''' </summary>
    Public ScreenState As Boolean = True
    Public CheckScreenTimer As New System.Timers.Timer
    Public ScreenCastTimer As New System.Timers.Timer()
    Public Const ScreenCastStartDuration As Integer = 30000
    ''' <summary>
    ''' Public and mutable, so the duration can change at runtime while the constant keeps the start
    ''' value.
    ''' </summary>
    Public ScreenCastDuration As Integer = ScreenCastStartDuration

    Public IpAddrList As New List(Of ipaddr)()

    Public Check4UpdateTimer As New Timers.Timer()
    Public Check4BrowserSize As New Timers.Timer()

    Public IsBeta As Boolean = False
    Public MaxUpdateError As Integer = 2

    Public SerCommList As New List(Of SerComm)

    Public ClosePopupConfig As New closePopupData
    Public HasClosePopup As Boolean = False
    Public MaxBackup As Integer = 5
    ''' <summary>
    ''' Set True in the constructor; while it stays True, SetFSState skips SetCosScreens when
    ''' switching to fullscreen.
    ''' </summary>
    Public PlayerIsStarting As Boolean = False
    Public B4UrlList As New List(Of data4url)

    ''' <summary>
    ''' Turned on only when a debug.txt file exists in the executable directory.
    ''' </summary>
    Public WriteDebugInfo As Boolean = False
    Public WV2Version As String = ""

    Public CBIFrames As New List(Of cosIFrame)
    Public isShutdown As Boolean = False
    Public forceShutdown As Boolean = False
    Public MacroList As New List(Of JObject)
    Public DisplayPowerStateL As New List(Of DisplayPowerState)
    ''' <summary>
    ''' Defaults to False; every EnableTaskManager or DisableTaskManager call in SetActivate depends
    ''' on it.
    ''' </summary>
    Public enadisaTaskManager As Boolean = False

    Private ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private ReadOnly HWND_NOTOPMOST As IntPtr = New IntPtr(-2)
    Private SC_MONITORPOWER As UInteger = &HF170UI
    Private WM_SYSCOMMAND As UInteger = &H112UI

    ''' <summary>
    ''' LoadURL and the script helpers use this control's CoreWebView2, so it must be initialised
    ''' before they are called.
    ''' </summary>
    Public WithEvents chromeBrowser As Microsoft.Web.WebView2.WinForms.WebView2

#Region "Main Functions"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Current and syncContext are captured after InitializeComponent on the thread that builds
        ' the form, so later code can reach this instance and post work back to that thread.
        PlayerIsStarting = True
        Current = Me
        syncContext = SynchronizationContext.Current

        ExeDir = AppDomain.CurrentDomain.BaseDirectory
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        ' Set before anything else, so 99 becomes the exit code unless later code sets another
        ' value before the process ends.
        Environment.ExitCode = 99
        Dim cmdargs() = Environment.GetCommandLineArgs()

        If UBound(cmdargs) > 0 AndAlso Not String.IsNullOrEmpty(cmdargs(1)) Then
            PlayerName = Trim(cmdargs(1))
            PlayerName = PlayerName.Trim(",")
        Else
            PlayerName = "player0"
            ConfigFile = Path.Combine(ExeDir, "config.json")
        End If
        If UBound(cmdargs) > 1 AndAlso Not String.IsNullOrEmpty(cmdargs(2)) Then
            cmdargs(2) = Trim(cmdargs(2))
            ConfigFile = cmdargs(2).Trim(",")
            ' A value without a backslash is treated as a file name in the executable directory;
            ' any value with a backslash is used as given.
            If Not ConfigFile.Contains("\") Then
                ConfigFile = Path.Combine(ExeDir, ConfigFile)
            End If

        Else
            ConfigFile = Path.Combine(ExeDir, "config.json")
        End If

        If UBound(cmdargs) > 2 AndAlso Not String.IsNullOrEmpty(cmdargs(3)) Then
            cmdargs(3) = Trim(cmdargs(3))
            cdpoURL = cmdargs(3).Trim(",")
            ' ToLower makes the check case-insensitive, and "https" also starts with "http", so
            ' only scheme-less hosts get the prefix.
            If Not cdpoURL.ToLower.StartsWith("http") Then
                cdpoURL = "https://" & cdpoURL
            End If
        End If

        ScreensFile = Path.Combine(ExeDir, "screens.json")
        hwFile = Path.Combine(ExeDir, "hw.json")
        CMDFile = Path.Combine(ExeDir, "cosStart.cmd")
        serialFile = Path.Combine(ExeDir, "serial.json")
        keyboardFile = Path.Combine(ExeDir, "keyboard.json")
        ClosePopupFFP = Path.Combine(ExeDir, "closepopup.json")
        IpAddrFile = Path.Combine(ExeDir, "ipaddr.json")

        If File.Exists(IpAddrFile) Then
            Dim sx = File.ReadAllText(IpAddrFile)
            ' When the JSON cannot be parsed, the assignment never happens and IpAddrList stays
            ' the empty list created at its declaration.
            Try
                IpAddrList = JsonConvert.DeserializeObject(Of List(Of ipaddr))(sx)

            Catch E As Exception

            End Try
        End If
        Dim di = New DirectoryInfo(ExeDir)
        UpdateDir = Path.Combine(di.Parent.FullName, "update")
        If Not Directory.Exists(UpdateDir) Then
            Directory.CreateDirectory(UpdateDir)
        End If
        ItemReportPath = Path.Combine(di.Parent.FullName, PlayerName, "ItemReport")
        If Not Directory.Exists(ItemReportPath) Then
            Directory.CreateDirectory(ItemReportPath)
        End If

        If File.Exists(Path.Combine(ExeDir, "debug.txt")) Then
            WriteDebugInfo = True
        End If

        AddHandler Me.ResizeBegin, AddressOf me_ResizeBegin
        AddHandler Me.ResizeEnd, AddressOf me_ResizeEnd
        ' A static SystemEvents handler, so it stays attached for as long as the process runs, not
        ' just while the form is open.
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf DisplaySettingsChanged
        ServicePointManager.Expect100Continue = True
        ' Applies to requests that go through ServicePointManager and forces TLS 1.2 for them.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub
    ''' <summary>
    ''' The mode strings are compared case-sensitively, and unknown values do nothing. "toggle"
    ''' chooses its direction from IsAliveMode. "test" shows the developer window but still starts
    ''' the alive timer.
    ''' </summary>
    Public Sub SetActivate(todo As String)
        Try
            If todo = "true" Then
                If enadisaTaskManager Then
                    DisableTaskManager()
                End If

                SetFSState("fullscreen")
                StartStopAliveQueue("start")
            ElseIf todo = "false" Then
                If enadisaTaskManager Then
                    EnableTaskManager()
                End If
                SetFSState("developer")
                StartStopAliveQueue("stop")
            ElseIf todo = "toggle" Then
                If IsAliveMode Then
                    If enadisaTaskManager Then
                        EnableTaskManager()
                    End If
                    SetFSState("developer")
                    StartStopAliveQueue("stop")
                Else
                    If enadisaTaskManager Then
                        DisableTaskManager()
                    End If
                    SetFSState("fullscreen")
                    StartStopAliveQueue("start")
                End If
            ElseIf todo = "test" Then
                If enadisaTaskManager Then
                    EnableTaskManager()
                End If
                SetFSState("developer")
                StartStopAliveQueue("start")
            End If

        Catch ex As Exception
            ' Logs the message plus the innermost message, going at most two InnerException levels
            ' deep; exceptions with an empty message are not logged.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
    End Sub

    Public Delegate Sub SetFSStateDelegate(todo As String)
    Public Sub SetFSState(todo As String)
        Try
            ' Invoke is synchronous, so a background caller waits until the UI thread has finished
            ' the change.
            If Me.InvokeRequired Then
                Dim dx As New SetFSStateDelegate(AddressOf SetFSState)
                Me.Invoke(dx, New Object() {todo})
            Else
                ' Both layouts are suspended so the border, size and panel changes are laid out in
                ' one pass when they resume at the end.
                Me.SuspendLayout()
                BrowserP.SuspendLayout()
                Select Case todo.ToLower
                    Case Is = "fullscreen"

                        If Not PlayerIsStarting Then
                            ' Blocks on the async screen setup until it finishes before the
                            ' buttons are hidden; skipped while the player is still starting.
                            SetCosScreens(False).GetAwaiter().GetResult()

                        End If

                        ButtonP.Visible = False
                        IsFSMode = True

                    Case Is = "developer"

                        ' Leaving maximized first means the size changes apply to the restored
                        ' window, which then shrinks by 60 px in each direction (for example
                        ' 1920x1080 becomes 1860x1020).
                        Me.WindowState = FormWindowState.Normal

                        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                        Me.Height = Me.Height - 60
                        Me.Width = Me.Width - 60
                        ButtonP.Visible = True
                        IsFSMode = False
                        ' ChangeCursor runs only here; the "toggle" branch switches to developer
                        ' layout without it.
                        ChangeCursor(False)

                    Case Is = "toggle"
                        If IsFSMode Then
                            Me.WindowState = FormWindowState.Normal

                            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                            Me.Height = Me.Height - 60
                            Me.Width = Me.Width - 60
                            ButtonP.Visible = True
                            IsFSMode = False
                        Else

                            If Not PlayerIsStarting Then
                                SetCosScreens(False).GetAwaiter().GetResult()
                            End If
                            ButtonP.Visible = False
                            IsFSMode = True
                        End If

                End Select
                Me.ResumeLayout(True)
                BrowserP.ResumeLayout(True)
                DebugWrite("SetFSState", $"todo: {todo}, IsFSMode: {IsFSMode.ToString}")
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Setting Enabled starts or stops the timer. Unknown strings change nothing, but still reset
    ''' HasIsAlive and refresh the label.
    ''' </summary>
    Public Sub StartStopAliveQueue(todo As String)
        Try
            If todo = "start" Then
                AliveTimer.Enabled = True
                IsAliveMode = True
            ElseIf todo = "stop" Then
                AliveTimer.Enabled = False
                IsAliveMode = False
            ElseIf todo = "toggle" Then
                If IsAliveMode Then
                    AliveTimer.Enabled = False
                    IsAliveMode = False
                Else
                    AliveTimer.Enabled = True
                    IsAliveMode = True
                End If
            End If
            HasIsAlive = False
            SetAliveLabel(PPC)
            DebugWrite("StartStopAliveQueue", $"todo: {todo}, IsAliveMode: {IsAliveMode.ToString}")
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    Public Delegate Sub LoadURLDelegate(url As String)
    Public Sub LoadURL(url As String)
        Try
            If Me.InvokeRequired Then
                Dim dx As New LoadURLDelegate(AddressOf LoadURL)
                Me.Invoke(dx, New Object() {url})
            Else
                ' Runs before every navigation, including reloads triggered with Nothing from the
                ' screen check.
                KillAllChrome4URL()
                'Get the Information for the loading
                If String.IsNullOrEmpty(url) Then
                    url = Player.loadurl
                End If
                ' The browser loads url, or Player.loadurl when url is empty. If url is empty
                ' and Player is Nothing, the lookup throws and the Catch logs it.
                chromeBrowser.CoreWebView2.Navigate(url)
                DebugWrite("LoadURL", $"{url} loaded")

            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Linear search of the installed encoders by format GUID; returns Nothing when no encoder
    ''' matches, so callers must handle that.
    ''' </summary>
    Private Shared Function GetEncoderInfo(format As ImageFormat) As ImageCodecInfo
        Dim j As Integer
        Dim encoders As ImageCodecInfo()
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).FormatID = format.Guid Then
                Return encoders(j)
            End If
        Next

        Return Nothing
    End Function

    Public Sub ShowHelp()
        Try
            ' Static text only; the listed keys are handled elsewhere.
            Dim stext As String = $"F1: Help{vbCrLf}F2: Cursor An{vbCrLf}F6: Com Ports{vbCrLf}F7: Display Data{vbCrLf}F8: Chrome Developer Tool{vbCrLf}F9: Reload VI (F5){vbCrLf}F10: Aktiv/Deaktiv schalten{vbCrLf}F11: Exit{vbCrLf}"
            ShowMessage("ShortKey Belegung", stext)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
    End Sub

    ''' <summary>
    ''' JsonConvert.ToString with a single-quote delimiter turns each value into an escaped
    ''' JavaScript string literal, so a value like it's becomes 'it\'s' and cannot break out of the
    ''' call. The result is "Executed in VI" once the call returns, or the exception message;
    ''' "start" is never returned.
    ''' </summary>
    Public Function TriggerEventinVI(teid As String, teparameter As String, tevalue As String) As String
        Dim res As String = "start"
        Try
            Dim cmd As String = $"DataManagement('eventtrigger',{JsonConvert.ToString(teid, "'"c)},{JsonConvert.ToString(tevalue, "'"c)});"
            ExecuteJSinMainUI(chromeBrowser, cmd)
            res = "Executed in VI"
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
            res = ex.Message
        End Try
        Return res
    End Function

    Public Function TriggerActioninVI(aid As String, avalue As String) As String
        Dim res = "start"
        Try
            ' Same quoting scheme as TriggerEventinVI, calling the page's ActionTrigger with the
            ' id and value.
            Dim cmd As String = $"ActionTrigger({JsonConvert.ToString(aid, "'"c)},{JsonConvert.ToString(avalue, "'"c)});"
            ExecuteJSinMainUI(chromeBrowser, cmd)
            res = "Executed in VI"
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
            res = ex.Message
        End Try
        Return res
    End Function

    Public Function SetVeltatroArtsInVI(vparts As String, fullflag As String) As String
        Dim res = "start"
        Try
            ' An empty flag is replaced with the text "false"; it reaches the page as the quoted
            ' string 'false', not a boolean.
            If String.IsNullOrEmpty(fullflag) Then
                fullflag = "false"
            End If
            ' The vparts payload is quoted as one string literal, so the page receives it as text,
            ' not as an object literal.
            vparts = JsonConvert.ToString(vparts, "'"c)
            Dim cmd As String = $"VeltatroArtsFromVP({vparts},{JsonConvert.ToString(fullflag, "'"c)});"
            ExecuteJSinMainUI(chromeBrowser, cmd)
            res = "Executed in VI"
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
            res = ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Recovery happens only in the reduced-display state: once CheckScreens reports "true", the
    ''' flag is cleared and the start page is reloaded. LoadURL moves itself onto the UI thread, so
    ''' calling it from this timer event is allowed.
    ''' </summary>
    Private Sub CheckScreenTimer_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            If Not ScreenState Then
                Dim state = CheckScreens()
                If state = "true" Then
                    ScreenState = True
                    WriteError("Das Überprüfen per Intervall hat einen reduzierten DisplayStatus gefunden, der jetzt aber nicht mehr gültig ist. Alle Displays sind vollständig. --> Reload URL (F5)")
                    LoadURL(Nothing)
                End If
            End If
            ' Runs on every tick, whatever the display state.
            UploadItemReportFiles()

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
    End Sub


#End Region


End Class
