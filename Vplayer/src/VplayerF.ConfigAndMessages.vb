Imports System.IO

Imports Newtonsoft.Json
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Imports System.Reflection
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Net.Sockets
Imports System.Drawing.Printing

Partial Public Class VplayerF
    Inherits Form





    ''' <summary>
    ''' Loads ConfigFile with Newtonsoft.Json and sets Player to the entry whose name matches
    ''' PlayerName, ignoring case. If the file is missing, deserialises to Nothing, or has no
    ''' matching entry, a new player is built with default paths, cdpoURL as its start address and
    ''' the default pairs, and it is added to ConfigData. Any exception is logged and the process
    ''' exits, so callers never continue with Player left unset.
    ''' </summary>
    Private Sub ReadConfigFile()
        Try

            ' Only the FileVersion string is used, to stamp playertype when a new ConfigData is
            ' created further down.
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)
            If File.Exists(ConfigFile) Then
                Dim _jsonSerializerSettings As JsonSerializerSettings = New JsonSerializerSettings()
                _jsonSerializerSettings.NullValueHandling = NullValueHandling.Include
                _jsonSerializerSettings.Formatting = Formatting.Indented
                Dim jsonString As String = File.ReadAllText(ConfigFile)
                ' Deserialisation can yield Nothing, for example when the file holds the JSON
                ' literal null; that case takes the Else branch at the bottom.
                ConfigData = JsonConvert.DeserializeObject(Of ConfigData)(jsonString)
                If ConfigData IsNot Nothing Then
                    ' Matching lowercases both sides, so "Player1" and "player1" are the same
                    ' entry. A players list that is Nothing, or an entry whose name is Nothing,
                    ' throws here and ends in the exit path of the Catch.
                    Dim query = From pl As player In ConfigData.players
                                Where pl.name.ToLower = PlayerName.ToLower
                                Select pl


                    If query IsNot Nothing AndAlso query.Count > 0 Then
                        ' TrimPlayerCLA gets the whole ConfigData before any player is taken from
                        ' it.
                        TrimPlayerCLA(ConfigData)
                        ' With duplicate names, the first matching entry wins and later ones are
                        ' ignored.
                        Player = query.FirstOrDefault
                        Dim di As New DirectoryInfo(ExeDir)
                        ' Empty paths default to sibling folders of the executable's directory.
                        ' For ExeDir C:\App\bin and PlayerName P1, MISErrorPath becomes
                        ' C:\App\P1\Error.
                        If String.IsNullOrEmpty(Player.MISErrorPath) Then
                            Player.MISErrorPath = Path.Combine(di.Parent.FullName, PlayerName, "Error")
                        End If
                        If String.IsNullOrEmpty(Player.BCachePath) Then
                            Player.BCachePath = Path.Combine(di.Parent.FullName, PlayerName, "Cache")
                        End If
                        If String.IsNullOrEmpty(Player.BLogPath) Then
                            Player.BLogPath = Path.Combine(di.Parent.FullName, PlayerName, "cefLog")
                        End If

                        ' The folders are created before anything writes to them. WriteError and
                        ' DebugWrite depend on MISErrorPath existing.
                        If Not Directory.Exists(Player.MISErrorPath) Then
                            Directory.CreateDirectory(Player.MISErrorPath)
                        End If
                        If Not Directory.Exists(Player.BCachePath) Then
                            Directory.CreateDirectory(Player.BCachePath)
                        End If
                        If Not Directory.Exists(Player.BLogPath) Then
                            Directory.CreateDirectory(Player.BLogPath)
                        End If

                        If String.IsNullOrEmpty(Player.OnOffDisplayProcess) Then
                            Player.OnOffDisplayProcess = "windows"
                        End If
                        ' When the start address equals cdpoURL, ignoring case, no URL parsing
                        ' happens: Domain, Customer, did and the cursor setting are left
                        ' untouched, and only missing default pairs are filled in.
                        If Not String.IsNullOrEmpty(Player.loadurl) AndAlso Player.loadurl.ToLower = cdpoURL.ToLower Then
                            If Player.clas.Count = 0 Then
                                SetDefaultCLAs()
                            End If
                        Else
                            Dim loadUri As Uri = Nothing
                            If Uri.TryCreate(Player.loadurl, UriKind.Absolute, loadUri) Then
                                ' Domain is the host with its first label dropped:
                                ' "kunde.example.com" gives "example.com". A host with no dot
                                ' gives IndexOf -1, so the whole host is kept.
                                Domain = loadUri.DnsSafeHost.Substring(loadUri.DnsSafeHost.IndexOf(".") + 1)

                                ' Customer is the first host label. It is reused with CDHost so
                                ' that both CDUrl and CustomerUrl share the scheme and Domain of
                                ' the start URL.
                                Customer = Split(loadUri.Host, ".")(0)
                                URLprefix = loadUri.Scheme & "://"
                                CDUrl = String.Format("{0}{1}.{2}", URLprefix, CDHost, Domain)
                                CustomerUrl = String.Format("{0}{1}.{2}", URLprefix, Customer, Domain)
                                ' Uri.Query includes the leading "?", so the key searches below
                                ' run over a string like "?deviceid=42&cursor=true".
                                Dim ps As String = loadUri.Query

                                ' The keys are found case-insensitively in a lowercased copy, and
                                ' that index is applied to the original string so the value keeps
                                ' its casing. deviceid is checked first, so a query holding both
                                ' keys sets did and never sets Devicename.
                                If ps.ToLower.Contains("deviceid=") Then
                                    ' The offset 9 is the length of "deviceid=".
                                    ' "?deviceid=42&cursor=true" yields "42&cursor=true", and the
                                    ' cut at the first "&" below leaves "42".
                                    did = ps.Substring(ps.ToLower.IndexOf("deviceid=") + 9)
                                    If did.Contains("&") Then
                                        did = did.Substring(0, did.ToLower.IndexOf("&"))
                                    End If
                                    ' An empty value such as "?deviceid=&x=1" is fatal: the
                                    ' message is logged and shown, then the process exits.
                                    If String.IsNullOrEmpty(did) Then
                                        ShowExitMessage(String.Format("Die definierte StartURL {0} enthält keine deviceid", Player.loadurl), "Fehlende Eingabeparameter")
                                        Environment.Exit(Environment.ExitCode)
                                    End If
                                ElseIf ps.ToLower.Contains("devicename=") Then
                                    ' The offset 11 is the length of "devicename=". The value is
                                    ' cut at the next "&" in the same way as deviceid.
                                    Devicename = ps.Substring(ps.ToLower.IndexOf("devicename=") + 11)
                                    If Devicename.Contains("&") Then
                                        Devicename = Devicename.Substring(0, Devicename.ToLower.IndexOf("&"))
                                    End If
                                    If String.IsNullOrEmpty(Devicename) Then
                                        ShowExitMessage(String.Format("Die definierte StartURL {0} enthält kein devicename", Player.loadurl), "Fehlende Eingabeparameter")
                                        Environment.Exit(Environment.ExitCode)
                                    End If
                                Else
                                    ' A start URL that carries neither key cannot identify the
                                    ' device, so the process exits here.
                                    ShowExitMessage(String.Format("Die definierte StartURL {0} besitzt kein devicename= oder deviceid im Query", Player.loadurl), "Fehlende Eingabeparameter")
                                    Environment.Exit(Environment.ExitCode)
                                End If

                                ' Default pairs are only added when the list is empty, so pairs
                                ' from the config file are never mixed with the defaults.
                                If Player.clas.Count = 0 Then
                                    SetDefaultCLAs()
                                End If
                                ' ChangeCursor gets False only when the query contains
                                ' "cursor=true", ignoring case. Any other query, including
                                ' "cursor=TRUE&...", which still matches, follows the rule as
                                ' written, and all others pass True.
                                If ps.ToLower.Contains("cursor=true") Then
                                    ChangeCursor(False)
                                Else
                                    ChangeCursor(True)
                                End If
                            Else
                                ' A start address that is not an absolute URI, including an empty
                                ' or Nothing one, is replaced by cdpoURL. Pairs already present
                                ' are kept.
                                Player.name = PlayerName
                                Player.loadurl = cdpoURL
                                If Player.clas.Count = 0 Then
                                    SetDefaultCLAs()
                                End If
                            End If
                        End If
                    Else
                        ' No entry matched PlayerName, so a new one is appended to the loaded
                        ' ConfigData. Its paths always use the defaults, and its pair list is
                        ' reset to the defaults only.
                        Player = New player
                        Player.name = PlayerName
                        Player.display = ""
                        Dim di As New DirectoryInfo(ExeDir)
                        Player.MISErrorPath = Path.Combine(di.Parent.FullName, PlayerName, "Error")
                        Player.BCachePath = Path.Combine(di.Parent.FullName, PlayerName, "Cache")
                        Player.BLogPath = Path.Combine(di.Parent.FullName, PlayerName, "cefLog")
                        If Not Directory.Exists(Player.MISErrorPath) Then
                            Directory.CreateDirectory(Player.MISErrorPath)
                        End If
                        If Not Directory.Exists(Player.BCachePath) Then
                            Directory.CreateDirectory(Player.BCachePath)
                        End If
                        If Not Directory.Exists(Player.BLogPath) Then
                            Directory.CreateDirectory(Player.BLogPath)
                        End If
                        If String.IsNullOrEmpty(Player.OnOffDisplayProcess) Then
                            Player.OnOffDisplayProcess = "windows"
                        End If
                        Player.loadurl = cdpoURL
                        ' The list is cleared before SetDefaultCLAs appends, which keeps the seven
                        ' defaults from being doubled.
                        Player.clas.Clear()
                        SetDefaultCLAs()
                        ConfigData.players.Add(Player)
                    End If
                Else
                    ' Deserialisation gave Nothing, so a fresh ConfigData is created. Its
                    ' playertype carries the executable's file version.
                    Player = New player
                    Player.name = PlayerName
                    Player.display = ""
                    Dim di As New DirectoryInfo(ExeDir)
                    Player.MISErrorPath = Path.Combine(di.Parent.FullName, PlayerName, "Error")
                    Player.BCachePath = Path.Combine(di.Parent.FullName, PlayerName, "Cache")
                    Player.BLogPath = Path.Combine(di.Parent.FullName, PlayerName, "cefLog")
                    If Not Directory.Exists(Player.MISErrorPath) Then
                        Directory.CreateDirectory(Player.MISErrorPath)
                    End If
                    If Not Directory.Exists(Player.BCachePath) Then
                        Directory.CreateDirectory(Player.BCachePath)
                    End If
                    If Not Directory.Exists(Player.BLogPath) Then
                        Directory.CreateDirectory(Player.BLogPath)
                    End If
                    If String.IsNullOrEmpty(Player.OnOffDisplayProcess) Then
                        Player.OnOffDisplayProcess = "windows"
                    End If
                    Player.loadurl = cdpoURL
                    Player.clas.Clear()
                    SetDefaultCLAs()
                    ConfigData = New ConfigData
                    ConfigData.playertype = String.Format("renveNo V{0}", fvi.FileVersion)
                    ConfigData.players.Add(Player)
                End If
            Else
                ' No config file exists. The same fresh ConfigData and default player as above are
                ' built in memory; nothing here writes the file back.
                Player = New player
                Player.name = PlayerName
                Player.display = ""
                Dim di As New DirectoryInfo(ExeDir)
                Player.MISErrorPath = Path.Combine(di.Parent.FullName, PlayerName, "Error")
                Player.BCachePath = Path.Combine(di.Parent.FullName, PlayerName, "Cache")
                Player.BLogPath = Path.Combine(di.Parent.FullName, PlayerName, "cefLog")
                If Not Directory.Exists(Player.MISErrorPath) Then
                    Directory.CreateDirectory(Player.MISErrorPath)
                End If
                If Not Directory.Exists(Player.BCachePath) Then
                    Directory.CreateDirectory(Player.BCachePath)
                End If
                If Not Directory.Exists(Player.BLogPath) Then
                    Directory.CreateDirectory(Player.BLogPath)
                End If
                If String.IsNullOrEmpty(Player.OnOffDisplayProcess) Then
                    Player.OnOffDisplayProcess = "windows"
                End If
                Player.loadurl = cdpoURL
                Player.clas.Clear()
                SetDefaultCLAs()
                ConfigData = New ConfigData
                ConfigData.playertype = String.Format("renveNo V{0}", fvi.FileVersion)
                ConfigData.players.Add(Player)
            End If
        Catch ex As Exception
            ' Up to two InnerException levels are inspected, and the innermost available message
            ' is the one logged. If Player is not yet set, WriteError only reaches DebugWrite and
            ' writes no file.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("ReadConfigFile")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("ReadConfigFile")))
                End If
            End If
            ' Every exception from reading or applying the configuration is fatal, not only errors
            ' in the JSON.
            ShowExitMessage(String.Format("Beim Lesen der Konfigdatei {0} wurde ein Fehler erzeugt! Fehlermeldung: {1}", ConfigFile, ex.Message), "Fehlende Eingabeparameter")
            Environment.Exit(Environment.ExitCode)
        End Try
    End Sub

    ''' <summary>
    ''' Appends seven fixed parameter/value pairs to Player.clas. Callers call it only when the list
    ''' is empty or has just been cleared. If Player is Nothing, the resulting exception is logged
    ''' and swallowed, and the list stays as it was.
    ''' </summary>
    Private Sub SetDefaultCLAs()
        Try
            Player.clas.Add(New cla With {.parameter = "--allow-running-insecure-content", .value = "1"})
            Player.clas.Add(New cla With {.parameter = "--autoplay-policy", .value = "no-user-gesture-required"})
            Player.clas.Add(New cla With {.parameter = "--enable-media-stream", .value = "1"})
            Player.clas.Add(New cla With {.parameter = "--disable-pinch", .value = "1"})
            Player.clas.Add(New cla With {.parameter = "--disable-web-security", .value = "1"})
            Player.clas.Add(New cla With {.parameter = "--allow-file-access-from-files", .value = "1"})
            Player.clas.Add(New cla With {.parameter = "--cos-hiddenpdftoolbaritems", .value = "save"})
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("SetDefaultCLAs")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("SetDefaultCLAs")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the physical pixel size and the scale factors through ByRef, rounded to two
    ''' decimals. A physical width of 3840 over logical Bounds.Width of 2560 gives sclX 1.5. On an
    ''' exception, the ByRef variables keep whatever values they held before the call.
    ''' </summary>
    Private Sub getRealScreenData(ByVal theScreen As Screen, ByRef RSsize As Size, ByRef sclX As Single, ByRef sclY As Single)
        Try
            ' The device context comes from the desktop window handle (IntPtr.Zero), so RSsize is
            ' the same for every theScreen passed in; only the divisors come from theScreen.
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Dim desktop As IntPtr = g.GetHdc
                RSsize = New Size(GetDeviceCaps(desktop, DESKTOPHORZRES), GetDeviceCaps(desktop, DESKTOPVERTRES))
                sclX = CSng(Math.Round(RSsize.Width / theScreen.Bounds.Width, 2))
                sclY = CSng(Math.Round(RSsize.Height / theScreen.Bounds.Height, 2))
                ' The HDC must be released before the Graphics is disposed by End Using. An
                ' exception thrown earlier skips this release.
                g.ReleaseHdc(desktop)
            End Using
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("getRealScreenData")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("getRealScreenData")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns "true" when every device name in the configured display's GroupHW exists and is
    ''' attached to the desktop. Otherwise it returns the missing names joined by commas. It returns
    ''' "false" when no display is set, no display entry matches, GroupHW is empty, or an exception
    ''' occurs.
    ''' </summary>
    Public Function CheckScreens() As String
        Dim ret As String = "false"
        Try
            If Not String.IsNullOrEmpty(Player.display) Then

                ' Display entries are matched by name, ignoring case. With duplicate names,
                ' List.Find returns the first one.
                Dim di As display = ConfigData.displays.Find(Function(x) x.name.ToLower = Player.display.ToLower)
                If di IsNot Nothing Then
                    If Not String.IsNullOrEmpty(di.GroupHW) Then
                        Dim allScreens As List(Of Screen) = Screen.AllScreens.ToList
                        Dim res As New Resolution
                        Dim vDisplays As List(Of Resolution.DISPLAY_DEVICE) = res.GetScreensAndData()

                        ' GroupHW is split on "," without trimming, so "\\.\DISPLAY1,
                        ' \\.\DISPLAY2" looks for " \\.\DISPLAY2" with a leading space, and that
                        ' name will be reported as missing.
                        Dim vgroups As String() = di.GroupHW.Split(",")
                        Dim aScreens As New List(Of Screen)
                        Dim mScreens As New List(Of String)
                        For Each vg As String In vgroups
                            ' A name must match both a WinForms Screen.DeviceName and a
                            ' DisplayName from GetScreensAndData before its state flags are
                            ' examined.
                            Dim rScreen As Screen = allScreens.Find(Function(scr) scr.DeviceName = vg)
                            If rScreen IsNot Nothing Then
                                Dim dev As Resolution.DISPLAY_DEVICE = vDisplays.Find(Function(v) v.DisplayName = vg)
                                ' An empty DisplayName means no device entry matched vg, so the
                                ' name counts as missing without a log line.
                                If Not String.IsNullOrEmpty(dev.DisplayName) Then
                                    ' A device that exists but is not attached to the desktop is
                                    ' logged and reported as missing, the same as an absent one.
                                    If dev.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop) Then
                                        aScreens.Add(rScreen)
                                    Else
                                        WriteError(String.Format("CheckScreens: Das Display {0} wird benötigt, ist aber nicht active --> MissingScreen", vg))
                                        mScreens.Add(vg)
                                    End If
                                Else
                                    mScreens.Add(vg)
                                End If
                            Else
                                mScreens.Add(vg)
                            End If
                        Next
                        If mScreens.Count > 0 Then
                            ' Example: GroupHW "\\.\DISPLAY1,\\.\DISPLAY2" with only DISPLAY1
                            ' attached returns "\\.\DISPLAY2".
                            ret = Join(mScreens.ToArray, ",")
                        Else
                            ret = "true"
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("CheckScreens")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("CheckScreens")))
                End If
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns "false" when no process with the given name runs or the first one found has exited.
    ''' Otherwise it returns that process's main window title, or "true" when the title is empty.
    ''' Only the first process is inspected.
    ''' </summary>
    Private Function IsVWatcherAlive() As String
        Dim msg As String = "false"
        Try
            Dim procs As Process() = Process.GetProcessesByName("cosWatcher")
            If procs IsNot Nothing AndAlso procs.Count > 0 Then
                Dim vw As Process = procs.FirstOrDefault
                If Not vw.HasExited Then
                    msg = vw.MainWindowTitle
                    If String.IsNullOrEmpty(msg) Then
                        msg = "true"
                    End If
                End If
                ' Every Process object returned is disposed, not just the one that was inspected.
                For Each p As Process In procs
                    p.Dispose()
                Next
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("IsVWatcherAlive")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("IsVWatcherAlive")))
                End If
            End If
        End Try
        Return msg
    End Function
    ''' <summary>
    ''' First asks the process to close through its main window. It then waits 1 second when there
    ''' is no window title, or 3 seconds when there is one, and kills the process if it is still
    ''' running. Close releases the Process object in every path that does not throw.
    ''' </summary>
    Public Sub Killit(process As Process)
        Try
            process.CloseMainWindow()
            ' Wait for the process to terminate
            If String.IsNullOrEmpty(process.MainWindowTitle) Then
                If Not process.WaitForExit(1000) Then
                    If Not process.HasExited Then
                        process.Kill()
                    End If
                End If
            Else
                If Not process.WaitForExit(3000) Then
                    If Not process.HasExited Then
                        process.Kill()
                    End If
                End If
            End If
            process.Close()
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("Killit")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("Killit")))
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Appends a timestamped entry to a per-day file named yyyy-MM-dd.txt in MISErrorPath, after
    ''' passing the message to DebugWrite. If Player or MISErrorPath is not set, nothing reaches the
    ''' file.
    ''' </summary>
    Public Sub WriteError(errorMessage As String)
        Try
            DebugWrite("WriteError", errorMessage)
            If Not String.IsNullOrEmpty(Player?.MISErrorPath) Then

                Dim errorFilePath As String = Player.MISErrorPath & "\" & DateTime.Today.ToString("yyyy-MM-dd") & ".txt"
                If Not File.Exists(errorFilePath) Then
                    File.Create(errorFilePath).Close()
                End If

                ' Write to the file:
                Using w As StreamWriter = File.AppendText(errorFilePath)

                    w.WriteLine(vbCrLf & "Log Entry : " & DateTime.Now.ToString())
                    w.WriteLine("Error Message: " & errorMessage)
                    w.WriteLine("__________________________")
                    ' Update the underlying file.
                    w.Flush()
                    ' Close the writer and underlying file.
                    w.Close()

                End Using
            End If
        Catch ex As Exception
            ' Failures go to the console instead of back into WriteError, which would otherwise
            ' call itself again.
            Console.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Logs the message, then shows a modal error box. It does not end the process; callers call
    ''' Environment.Exit afterwards.
    ''' </summary>
    Public Sub ShowExitMessage(message As String, Optional caption As String = "Fehlende Eingabeparameter")
        Try
            WriteError(message)
            MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("ShowExitMessage")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("ShowExitMessage")))
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The parameter order is caption then message, the reverse of MessageBox.Show, which receives
    ''' them swapped back below.
    ''' </summary>
    Public Sub ShowMessage(caption As String, message As String)
        Try
            MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("ShowMessage")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("ShowMessage")))
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Appends "timestamp caller: message" to yyyy-MM-dd_debugInfo.txt, but only while
    ''' WriteDebugInfo is True and Player.MISErrorPath is set. The line is formatted even when
    ''' nothing gets written.
    ''' </summary>
    Public Sub DebugWrite(caller As String, message As String)
        Try
            Dim debugMessage As String = String.Format("{0} {1}: {2}", DateTime.Now.ToString, caller, message)
            If WriteDebugInfo Then
                If Not String.IsNullOrEmpty(Player?.MISErrorPath) Then

                    Dim errorFilePath As String = Player.MISErrorPath & "\" & DateTime.Today.ToString("yyyy-MM-dd") & "_debugInfo.txt"
                    If Not File.Exists(errorFilePath) Then
                        File.Create(errorFilePath).Close()
                    End If

                    ' Write to the file:
                    Using w As StreamWriter = File.AppendText(errorFilePath)

                        w.WriteLine(debugMessage)
                        ' Update the underlying file.
                        w.Flush()
                        ' Close the writer and underlying file.
                        w.Close()

                    End Using
                End If
            End If
        Catch ex As Exception
            ' WriteError writes through DebugWrite, so a failure here goes to the console.
            If Not String.IsNullOrEmpty(ex.Message) Then
                ' Same innermost-message choice as the other handlers, over at most two
                ' InnerException levels.
                If ex.InnerException IsNot Nothing Then
                    Console.WriteLine(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("DebugWrite")))
                Else
                    Console.WriteLine(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("DebugWrite")))
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds a text report of every screen and shows it in an information box. The report covers
    ''' working-area origin, physical and logical size, scale factors, and power state read over
    ''' DDC. When the form's screen can be found, the current display name and the form's own
    ''' location and size are appended.
    ''' </summary>
    Public Sub DisplayData()
        Try
            Dim actScreen As Screen = Nothing
            Dim actDisplayName As String = ""
            Try
                ' Send runs the delegate synchronously on the context's thread, so actScreen is
                ' filled in before the next line. Any failure is swallowed and leaves actScreen
                ' Nothing, which skips the current-display part of the report.
                syncContext.Send(Sub()
                                     actScreen = Screen.FromControl(Me)
                                     actDisplayName = actScreen.DeviceName
                                 End Sub, Nothing)
            Catch ex As Exception

            End Try
            Dim sc As List(Of Screen) = Screen.AllScreens().ToList
            Dim ddct As New pellaVik.DDCTools
            Dim DisplaysDDC As List(Of pellaVik.MonitorInfo) = ddct.GetMonitors()
            ' A Nothing result becomes an empty list, so Find below returns Nothing and every
            ' screen reports no DDC support.
            If DisplaysDDC Is Nothing Then
                DisplaysDDC = New List(Of pellaVik.MonitorInfo)
            End If
            Dim s As String = "All Displays" & vbCrLf & vbCrLf
            '====================
            ' phys. Resolution
            ' =================
            Dim sclX As Single
            Dim sclY As Single
            Dim RSsize As Size
            For Each scr In sc
                ' The ByRef outputs are reused for each screen; if the call fails, the previous
                ' screen's values appear in this line of the report.
                getRealScreenData(scr, RSsize, sclX, sclY)
                ' Screens are paired with DDC monitors by device name. A screen with no match
                ' keeps "unknown/off" and False.
                Dim mif As pellaVik.MonitorInfo = DisplaysDDC.Find(Function(md) md.Name = scr.DeviceName)
                Dim PowerByDDC As Boolean = False
                Dim PowerState As String = "unknown/off"
                If mif IsNot Nothing Then
                    PowerByDDC = ddct.IsDDCFeatureSupported(mif, "D6")
                    Try
                        Dim ps As UInt32 = GetPowerStateOfMonitor(mif, "D6")
                        ' GetPowerStateOfMonitor returns 999 on failure, which maps to
                        ' "unknown/off". A value of 1 becomes "on", and every other value becomes
                        ' "off".
                        PowerState = If(ps = 999, "unknown/off", "off")
                        If ps = 1 Then
                            PowerState = "on"
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' Placeholder {11} is PowerState and {10}{10} closes each entry with two line
                ' breaks. Width and Height show the physical size, while BWidth and BHeight show
                ' the logical Bounds.
                s &= String.Format("Name: {0}, X: {1}, Y: {2}, Width: {3}, BWidth: {4}, Height: {5}, BHeight: {6}, sclX/sclY: {7}/{8}, DDC Power Support: {9}, Power State: {11}{10}{10}",
                                   scr.DeviceName, scr.WorkingArea.Location.X, scr.WorkingArea.Location.Y, RSsize.Width.ToString, scr.Bounds.Width.ToString, RSsize.Height.ToString, scr.Bounds.Height.ToString, sclX, sclY, PowerByDDC.ToString, vbCrLf, PowerState)
            Next
            Dim msg As String = s
            If actScreen IsNot Nothing Then
                ' The listing is wrapped in line breaks and followed by the form's current display
                ' name.
                msg = String.Format("{0}{1}{0}Actual Displayname: {2}{0}", vbCrLf, msg, actDisplayName)
                getRealScreenData(actScreen, RSsize, sclX, sclY)
                ' These figures come from the form itself (Me.Location and Me.Size), not from the
                ' screen data computed on the line above.
                msg &= String.Format("Dimension: X: {1}, Y: {2}, Width: {3}, Height: {4}{0}", vbCrLf, Me.Location.X.ToString, Me.Location.Y.ToString, Me.Size.Width.ToString, Me.Size.Height.ToString)
            End If
            ShowMessage("FullScreen Werte", msg)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("DisplayData")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("DisplayData")))
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads the current value of a VCP feature from the first physical monitor behind
    ''' monitorInfo.Desktop. It returns 999 when no monitors are returned, the read fails, or an
    ''' exception occurs.
    ''' </summary>
    Public Function GetPowerStateOfMonitor(monitorInfo As pellaVik.MonitorInfo, code As String) As UInt32
        Dim retValue As UInt32 = 999
        Try
            Dim monitors As PHYSICAL_MONITOR() = GetPhysicalMonitors(monitorInfo.Desktop)
            If monitors IsNot Nothing Then
                ' The code is parsed as hexadecimal and passed as one character: "D6" parses to
                ' 214, which becomes ChrW(214).
                Dim c As Char = ChrW(Integer.Parse(code, System.Globalization.NumberStyles.HexNumber))
                Dim CurrentValue As UInt32 = 0
                Dim MaxValue As UInt32 = 0
                ' Only monitors(0) is queried, even when several physical monitors share the
                ' handle. MaxValue is read but not used.
                If GetVCPFeatureAndVCPFeatureReply(monitors(0).hPhysicalMonitor, c, IntPtr.Zero, CurrentValue, MaxValue) Then
                    retValue = CurrentValue
                End If
                ' All physical monitor handles returned above are released after the read, whether
                ' or not it succeeded.
                DestroyPhysicalMonitors(CUInt(monitors.Length), monitors)
            End If
        Catch ex As Exception
            ' This handler logs a fixed method name and only the first inner message, unlike the
            ' GetCaller pattern used elsewhere.
            If ex IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                    WriteError(String.Format("GetPowerStateOfMonitor: Fehlermeldung: {0}, InnerException: {1}", ex.Message, ex.InnerException.Message))
                Else
                    WriteError(String.Format("GetPowerStateOfMonitor: Fehlermeldung: {0}", ex.Message))
                End If
            End If
        End Try
        Return retValue
    End Function

End Class
