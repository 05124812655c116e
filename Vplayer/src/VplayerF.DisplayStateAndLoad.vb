' Handles the form's startup sequence and switches the attached displays on or off. The load
' handler reads version data and checks the runtime prerequisites, then optionally waits and reads
' the configuration. It then signs in, may reload the configuration and sets up the screens. After
' that it clears caches on request, reports the result of an earlier update, wires its timers and
' starts the browser last. SetDisplayState reads a comma-separated list in
' Player.OnOffDisplayProcess and routes the same state either to a window system command or to a
' DDC write on every monitor. Every method catches its own exceptions and logs them through
' WriteError instead of rethrowing.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports pellaVik
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits Form



    ''' <summary>
    ''' Trims the parameter and value of every command-line entry of every player, changing the
    ''' objects in place. Player lists or entry lists that are Nothing or empty are skipped. A
    ''' Nothing parameter or value throws, which is logged and ends the loop, leaving later entries
    ''' untrimmed.
    ''' </summary>
    Private Sub TrimPlayerCLA(ByRef configdata As ConfigData)
        Try
            ' With a Nothing collection, the lifted comparison gives Nothing, which If treats as
            ' False.
            If configdata?.players?.Count > 0 Then
                For Each p_player As player In configdata.players
                    If p_player.clas?.Count > 0 Then
                        For Each cx As cla In p_player.clas
                            cx.parameter = cx.parameter.Trim()
                            cx.value = cx.value.Trim()
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            ' Exceptions with an empty message are not logged. Otherwise the log also carries the
            ' inner exception's message, or the message one level deeper when that exists.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("TrimPlayerCLA")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("TrimPlayerCLA")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Takes the Windows monitor-power value (-1 on, 1 low power, 2 off) and applies it through
    ''' every mechanism listed in Player.OnOffDisplayProcess.
    ''' </summary>
    Public Sub SetDisplayState(state As Integer)
        Dim c_state As UInteger
        Try
            ' Maps the state to the value written to DDC feature D6: -1 becomes 1, 1 becomes 4 and
            ' 2 becomes 5. Any other state leaves c_state at 0, and 0 is what gets written.
            Select Case state
                Case -1
                    c_state = 1
                Case 2
                    c_state = 5
                Case 1
                    c_state = 4
            End Select
            ' An unset setting falls back to the window-message route, and the default is stored
            ' back into Player.
            If String.IsNullOrEmpty(Player.OnOffDisplayProcess) Then
                Player.OnOffDisplayProcess = "windows"
            End If
            Dim p_strings() As Char = {","c}
            ' For example, "windows,,DDC" gives "windows" and "DDC". Matching is case-insensitive,
            ' so both routes run in list order, and unknown names are ignored.
            Dim p_processes As List(Of String) = Player.OnOffDisplayProcess.Split(p_strings, StringSplitOptions.RemoveEmptyEntries).ToList
            For Each p_process As String In p_processes
                Select Case p_process.ToLower
                    Case "windows"
                        SetWindowsDisplayState(state)
                    Case "ddc"
                        ' Every monitor that GetMonitors reports receives the same value.
                        Dim p_ddctools As New DDCTools
                        Dim pmonitor As List(Of pellaVik.MonitorInfo) = p_ddctools.GetMonitors()
                        For Each monitor As pellaVik.MonitorInfo In pmonitor
                            p_ddctools.SetDDCFeature(monitor, "D6", c_state)
                        Next
                End Select
            Next

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("SetDisplayState")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("SetDisplayState")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sends the monitor-power system command for the state through this form's window, passing the
    ''' state unchanged as the lParam.
    ''' </summary>
    Public Sub SetWindowsDisplayState(state As Integer)
        Try
            ' Calls arriving from a timer or background thread are re-invoked synchronously on the
            ' UI thread that owns Me.Handle.
            If Me.InvokeRequired Then
                Dim d As New SetWindowsDisplayStateDelegate(AddressOf SetWindowsDisplayState)
                ' We need to make a delegate call on the main UI thread
                Me.Invoke(d, New Object() {state})
            Else
                Dim result As IntPtr = SendMessage(Me.Handle, WM_SYSCOMMAND, SC_MONITORPOWER, state)
                ' After powering on (-1), an Escape key press is sent to the active window.
                If state = -1 Then
                    SendKeys.SendWait("{ESC}")
                End If
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("SetWindowsDisplayState")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("SetWindowsDisplayState")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Startup order matters here. The optional delay precedes reading the configuration, and the
    ''' JWT is fetched before the configuration version check that may trigger a second read.
    ''' Screens are set up before full-screen mode, and the browser is initialised last. Any
    ''' exception aborts the remaining steps and is only logged.
    ''' </summary>
    Private Async Sub VplayerF_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim locFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)
            playerVersion = locFileVersionInfo.FileVersion
            Vpversion = "WV2 " & locFileVersionInfo.FileVersion
            ' The build counts as beta when its file description contains "beta" in any case.
            If Not String.IsNullOrEmpty(locFileVersionInfo.FileDescription.ToLower) AndAlso locFileVersionInfo.FileDescription.ToLower.Contains("beta") Then
                IsBeta = True
            End If
            ' Version of the watcher executable beside this one, if present, with "beta" appended
            ' for beta builds.
            If File.Exists(Path.Combine(ExeDir, "cosWatcher.exe")) Then
                Dim fviWatcher As FileVersionInfo = FileVersionInfo.GetVersionInfo(Path.Combine(ExeDir, "cosWatcher.exe"))
                If fviWatcher IsNot Nothing Then
                    Vwversion = "Vw " & fviWatcher.FileVersion.ToLower
                    If Not String.IsNullOrEmpty(fviWatcher.FileDescription) AndAlso fviWatcher.FileDescription.ToLower.Contains("beta") Then
                        Vwversion &= "beta"
                    End If
                End If

            End If
            If Environment.Is64BitProcess Then
                bitness = "x64"
            Else
                bitness = "x86"
            End If
            Try
                ' An empty version string means no WebView2 runtime is installed, and the user is
                ' shown an exit message.
                WV2Version = CoreWebView2Environment.GetAvailableBrowserVersionString(Nothing, Nothing)
                If String.IsNullOrEmpty(WV2Version) Then
                    ShowExitMessage("WebView2 ist nicht installiert. Bitte installieren sie Microsoft Edge WebView2 über folgenden Link: https://developer.microsoft.com/de-de/microsoft-edge/webview2/consumer/?cs=1873324239&form=MA13LH" & vbNewLine & vbNewLine &
                                    "Hinweis: Mit CTRL+C können sie den Text der Nachricht kopieren", "WebView2 Check")
                End If
            Catch ex As Exception
                WriteError($"GetAvailableBrowserVersionString: Fehlermeldung: {ex.Message}")
                ShowExitMessage($"Bei der Überprüfung auf die installierte WebView2 Version ist ein Fehler aufgetreten. {vbNewLine}{vbNewLine} Fehlermeldung: {ex.Message}", "WebView2 Check")
            End Try
            ' The runtime check belongs to the .NET 8 build; the .NET Framework 4.8 build has no .NET 8 to look for.
#If NET8_0_OR_GREATER Then
            Try
                Dim dotnetversion As Version = Environment.Version
                If dotnetversion IsNot Nothing Then
                    If dotnetversion.Major < 8 Then
                        ShowExitMessage(".NET 8.0 ist nicht installiert. Bitte installieren sie .NET Desktop Runtime 8.0 über folgenden Link: https://dotnet.microsoft.com/en-us/download/dotnet/8.0" & vbNewLine & vbNewLine &
                                    "Hinweis: Mit CTRL+C können sie den Text der Nachricht kopieren", ".NET Check")
                    End If
                Else
                    ShowExitMessage(".NET 8.0 ist nicht installiert. Bitte installieren sie .NET Desktop Runtime 8.0 über folgenden Link: https://dotnet.microsoft.com/en-us/download/dotnet/8.0" & vbNewLine & vbNewLine &
                                "Hinweis: Mit CTRL+C können sie den Text der Nachricht kopieren", ".NET Check")
                End If
            Catch ex As Exception
                WriteError($".NET Check: Fehlermeldung: {ex.Message}")
                ShowExitMessage($"Bei der Überprüfung auf die installierte .NET Desktop Runtime Version ist ein Fehler aufgetreten. {vbNewLine}{vbNewLine} Fehlermeldung: {ex.Message}", ".NET Check")
            End Try
#End If

            ' The window title combines the player name, this file version, the process bitness
            ' and the WebView2 runtime version.
            PlayerMainWinTitle = $"{PlayerName}: cosPlayer: {playerVersion}, Environment: {bitness}, Chromium: {WV2Version}"
            Me.Text = PlayerMainWinTitle
            ' The digits after "player" in the name, in any case, set a start delay in seconds.
            ' For example, "cosPlayer12" gives "12", a wait of 12000 ms. Text that is not a number
            ' gives no delay, and so does a name without "player".
            Dim p_id As String = If(PlayerName.ToLower.Contains("player"), PlayerName.ToLower.Substring(PlayerName.ToLower.IndexOf("player") + 6), "")
            If Not String.IsNullOrEmpty(p_id) Then
                Dim c_waitcounter As Integer = 0
                If Integer.TryParse(p_id, c_waitcounter) Then
                    Await Task.Delay(c_waitcounter * 1000)
                End If
            End If
            ' The first read loads the settings used by the steps below, such as
            ' enableConfigManagement and EnumDisplays.
            ReadConfigFile()

            Await GetJWT()
            ' The configuration is re-read only when management is enabled and CheckConfigVersion
            ' returns True.
            Dim doreadconfig As Boolean = False
            If Player.enableConfigManagement Then
                doreadconfig = Await CheckConfigVersion()
            End If
            If doreadconfig Then
                ReadConfigFile()
            End If
            If Player.EnumDisplays Then
                Await CheckSetScreensResolution()
            End If
            ' Screens are set before the window loses its border and enters full-screen mode.
            Await SetCosScreens(False)
            FormBorderStyle = FormBorderStyle.None
            ButtonP.Visible = False
            IsFSMode = True
            ' The marker file is deleted before the cache directories, so a requested cache clear
            ' runs only once.
            If File.Exists(Path.Combine(ExeDir, "clearcache.txt")) Then
                File.Delete(Path.Combine(ExeDir, "clearcache.txt"))
                If Directory.Exists(Player.BCachePath) Then
                    DeleteDirectoryRecursive(Player.BCachePath, True)
                End If
                Dim userDataFolder As String = Path.Combine(ExeDir, "cosPlayer.exe.WebView2")
                If Directory.Exists(userDataFolder) Then
                    DeleteDirectoryRecursive(userDataFolder, True)
                End If
            End If
            Await CheckStartSerial()
            Await CheckClosePopupVersion()
            ' All three timers are created disabled here and raise their events on thread-pool
            ' threads. AliveTimer ticks every 5 s and CheckScreenTimer every 120 s (120000 ms).
            AliveTimer.AutoReset = True
            AliveTimer.Interval = 5000
            AliveTimer.Enabled = False
            AddHandler AliveTimer.Elapsed, AddressOf AliveTimer_tick
            IsAliveMode = False
            HasIsAlive = False
            ' CheckScreenTimer einrichten
            CheckScreenTimer.AutoReset = True
            CheckScreenTimer.Interval = 120000
            CheckScreenTimer.Enabled = False
            AddHandler CheckScreenTimer.Elapsed, AddressOf CheckScreenTimer_tick
            ' ScreenCastTimer: once a screencast is asked for, every tick sends a frame until
            ' ScreenCastDuration is used up (GetScreenCast).
            ScreenCastTimer.AutoReset = True
            ScreenCastTimer.Interval = 1000
            AddHandler ScreenCastTimer.Elapsed, Sub() GetScreenCast()

            ' Check Updatevp
            Dim c_updateresultfile As String = Path.Combine(UpdateDir, "updatevp_status.txt")
            ' The status file holds "true" after a successful update and an error text otherwise.
            ' It is deleted only when SendMessagetoAdmins reports success, so an unsent report is
            ' retried on the next start. Errors in this block are ignored.
            If File.Exists(c_updateresultfile) Then
                Try
                    Dim c_updateresult As String = File.ReadAllText(c_updateresultfile)
                    If Not String.IsNullOrEmpty(c_updateresult) Then
                        Dim updatesuccess As Boolean = True
                        Dim update_version As String = "unbekannt"
                        Dim fviplayer As FileVersionInfo = FileVersionInfo.GetVersionInfo(Path.Combine(ExeDir, "cosPlayer.exe"))
                        If fviplayer IsNot Nothing Then
                            update_version = fviplayer.FileVersion
                        End If

                        If c_updateresult.ToLower = "true" Then
                            updatesuccess = Await SendMessagetoAdmins("cosPlayer Update erfolgreich", $"Der cosPlayer Update wurde erfolgreich durchgeführt. Aktuelle Version {update_version}, Player ID: {did}")
                            WriteError("Der cosPlayer Update war erfolgreich. Aktuelle Version " & update_version)
                        Else
                            updatesuccess = Await SendMessagetoAdmins("cosPlayer Update fehlgeschlagen", $"Der cosPlayer Update konnte nicht durchgeführt werden. Aktuelle Version {update_version}, Player ID: {did}, Fehlermeldung: {c_updateresult}")
                            WriteError("Der cosPlayer Update ist fehlgeschlagen. Aktuelle Version: " & update_version & ", Fehlermeldung: " & c_updateresult)
                        End If
                        If updatesuccess Then
                            File.Delete(c_updateresultfile)
                        End If
                    End If
                Catch
                End Try
            End If

            ' Browser Size
            If Player.CheckBrowserSizeIntervall <> -1 Then
                Check4BrowserSize.AutoReset = True
                ' The setting is in seconds, so 30 gives 30000 ms. A value of -1 leaves this timer
                ' unconfigured.
                Check4BrowserSize.Interval = Player.CheckBrowserSizeIntervall * 1000
                Check4BrowserSize.Enabled = False 'erst nach initialisierung des browerControllers starten
                AddHandler Check4BrowserSize.Elapsed, AddressOf Check4BrowserDisplaySize
            End If

            ' Keeps the timer field reachable up to this point, across the awaits above.
            GC.KeepAlive(AliveTimer)
            ' Browser initialisation comes last because it relies on the settings, screens and
            ' timers prepared above.
            Await InitializeCEF()
        Catch ex As Exception
            ' Same logging pattern as in the other methods: an empty message is dropped, and the
            ' inner message is taken from up to two levels down.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("VplayerF_Load")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("VplayerF_Load")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

End Class
