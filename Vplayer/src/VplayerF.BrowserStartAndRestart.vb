' Builds, configures and rebuilds the form's embedded WebView2 browser, and restarts the whole
' application. InitializeCEF turns the entries of Player.clas into environment options, Chromium
' command-line arguments and runtime settings, picks a cache folder, creates the environment, and
' then docks the browser in BrowserP and navigates to Player.loadurl. RestartWV2 reports a status,
' detaches and disposes the current browser, and calls InitializeCEF again. Restart can report and
' stop the browser first, then closes the serial devices and relaunches the process. The shared
' state is chromeBrowser, Player.clas and the enadisaTaskManager and forceShutdown flags.
Imports System.IO
Imports System.Management
Imports System.Windows
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports pellaVik
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Microsoft.Win32

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Work happens in two passes over Player.clas. Environment options only take effect if they
    ''' are set before CoreWebView2Environment.CreateAsync, while Settings exist only after
    ''' EnsureCoreWebView2Async. Errors are logged, not rethrown, so an awaiting caller always sees
    ''' this function complete.
    ''' </summary>
    Public Async Function InitializeCEF() As Task
        Try

            ' ---- Get CoreWebView2Environment object
            Dim options = New CoreWebView2EnvironmentOptions()
            options.IsCustomCrashReportingEnabled = True

            ' RemoteDebuggingPort is used as a Boolean here, so any nonzero port adds the entry
            ' once. For example, port 9222 becomes "--remote-debugging-port=9222" in the browser
            ' arguments. A zero port removes any existing entry, so a stale port is not passed on.
            If Player.RemoteDebuggingPort Then
                If Player.clas.Find(Function(x) x.parameter.ToLower = "--remote-debugging-port") Is Nothing Then
                    Player.clas.Add(New cla() With {.parameter = "--remote-debugging-port", .value = Player.RemoteDebuggingPort})
                End If
            Else
                Dim tcla As cla
                tcla = Player.clas.Find(Function(x) x.parameter.ToLower = "--remote-debugging-port")
                If tcla IsNot Nothing Then
                    Player.clas.Remove(tcla)
                End If
            End If

            Dim AdditionalBrowserArguments As New List(Of String)

            For Each cl As cla In Player.clas
                ' This rewrites the shared entry in place, so later passes and later restarts see
                ' the prefixed name. For example, "lang" becomes "--lang".
                If Not cl.parameter.ToLower.StartsWith("--") Then
                    cl.parameter = $"--{cl.parameter}"
                End If
                If cl.parameter.ToLower.StartsWith("--cos-") Then
                    Select Case cl.parameter.ToLower
                        Case "--cos-allowsinglesignonusingosprimaryaccount"
                            ' ---- Type: bool, Default: false, Name sets AllowSingleSignOnUsingOSPrimaryAccount
                            Dim Value As Boolean = False
                            ' For the default-false options, only the exact value "1" enables
                            ' them. Empty values or anything else keep false.
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "1" Then
                                    Value = True
                                End If
                            End If
                            options.AllowSingleSignOnUsingOSPrimaryAccount = Value

                        Case "--cos-exclusiveuserdatafolderaccess"
                            ' ---- Type: bool, Default: false, Name sets ExclusiveUserDataFolderAccess
                            Dim Value As Boolean = False
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "1" Then
                                    Value = True
                                End If
                            End If
                            options.ExclusiveUserDataFolderAccess = Value

                        Case "--cos-arebrowserextensionsenabled"
                            ' ---- Type: bool, Default: true, Name sets AreBrowserExtensionsEnabled
                            Dim Value As Boolean = True
                            If Not String.IsNullOrEmpty(cl.value) Then
                                ' For the default-true options, only the exact value "0" disables
                                ' them. Any other value keeps true.
                                If cl.value = "0" Then
                                    Value = False
                                End If
                            End If
                            options.AreBrowserExtensionsEnabled = Value

                        ' Unknown "--cos-" names are dropped silently; they never reach the
                        ' browser arguments.
                        Case Else
                    End Select

                Else
                    'kein --cos oder einer der CoreWebView2EnvironmentOption -> dann weitergeben
                    'allerdings --disable-pinch ignorieren
                    If Not cl.parameter.ToLower = "--disable-pinch" Then
                        Dim strcl As String
                        ' Each passed argument has the form name=value, even when the value is
                        ' empty. For example, parameter "--lang" with value "de" gives
                        ' "--lang=de", and a missing value gives "--lang=".
                        strcl = $"{cl.parameter}={cl.value}"
                        AdditionalBrowserArguments.Add(strcl)
                    End If
                End If
            Next
            If AdditionalBrowserArguments.Count > 0 Then
                ' All arguments are joined into one space-separated string, which is the format
                ' AdditionalBrowserArguments takes.
                Dim sadd As String = String.Join(" ", AdditionalBrowserArguments.ToArray())
                options.AdditionalBrowserArguments = sadd
            End If

            chromeBrowser = New WebView2

            ' An explicit BCachePath wins and is created if absent. Otherwise the cache sits
            ' beside the executable folder, under the player name. For example, ExeDir C:\app\bin
            ' and no PlayerName give C:\app\player0\Cache.
            Dim cache As String = Nothing
            If Not String.IsNullOrEmpty(Player.BCachePath) Then
                If Not Directory.Exists(Player.BCachePath) Then
                    Directory.CreateDirectory(Player.BCachePath)
                End If
                cache = Player.BCachePath
            Else
                Dim cacheDir As New DirectoryInfo(ExeDir)
                ' Defaulting PlayerName here also changes the form's field, so later uses see
                ' "player0".
                If String.IsNullOrEmpty(PlayerName) Then
                    PlayerName = "player0"
                End If
                cache = Path.Combine(cacheDir.Parent.FullName, PlayerName, "Cache")
            End If
            CreateWV2CacheDirWithACL(cache)

            ' Passing Nothing as the browser folder makes WebView2 use the installed runtime. The
            ' cache path becomes the user data folder.
            Dim WV2Env As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, cache, options)

            ' These handlers are attached to the WinForms control before initialization, so
            ' CoreWebView2InitializationCompleted cannot be missed.
            AddHandler chromeBrowser.CoreWebView2InitializationCompleted, AddressOf chromeBrowser_CoreWebView2InitializationCompleted
            AddHandler chromeBrowser.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
            AddHandler chromeBrowser.NavigationCompleted, AddressOf chromeBrowser_NavigationCompleted
            AddHandler chromeBrowser.KeyDown, AddressOf chromeBrowser_KeyDown

            Await chromeBrowser.EnsureCoreWebView2Async(WV2Env)

            ' These handlers hang on chromeBrowser.CoreWebView2, which is only non-null after
            ' EnsureCoreWebView2Async finished.
            AddHandler chromeBrowser.CoreWebView2.FrameCreated, AddressOf chromeBrowser_FrameCreated
            AddHandler chromeBrowser.CoreWebView2.ProcessFailed, AddressOf chromeBrowser_ProcessFailed

            Dim sw As CoreWebView2Settings = chromeBrowser.CoreWebView2.Settings
            sw.IsScriptEnabled = True
            sw.IsWebMessageEnabled = True
            sw.AreDefaultScriptDialogsEnabled = True
            ' AddHostObjectToScript below fails unless host objects are allowed, so this flag must
            ' stay enabled.
            sw.AreHostObjectsAllowed = True

            ' The second pass applies runtime settings. Because the first pass already prefixed
            ' every name, the prefix check here only matters for entries that were added since.
            For Each cl As cla In Player.clas
                If Not cl.parameter.ToLower.StartsWith("--") Then
                    cl.parameter = $"--{cl.parameter}"
                End If
                If cl.parameter.ToLower.StartsWith("--cos-") Then
                    Select Case cl.parameter.ToLower
                        ' These options were already consumed before the environment existed, and
                        ' changing them now would have no effect.
                        Case "--cos-allowsinglesignonusingosprimaryaccount"
                            'CoreWebView2EnvironmentOption - muss in der Init angegeben werden

                        Case "--cos-exclusiveuserdatafolderaccess"
                            'CoreWebView2EnvironmentOption - muss in der Init angegeben werden

                        Case "--cos-arebrowseracceleratorkeysenabled"
                            ' ---- Type: bool, Default: true, Name sets AreBrowserAcceleratorKeysEnabled
                            Dim Value As Boolean = True
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "0" Then
                                    Value = False
                                End If
                            End If
                            chromeBrowser.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = Value

                        Case "--cos-arebrowserextensionsenabled"
                            'CoreWebView2EnvironmentOption - muss in der Init angegeben werden

                        Case "--cos-isgeneralautofillenabled"
                            ' ---- Type: bool, Default: true, Name sets IsGeneralAutofillEnabled
                            Dim Value As Boolean = True
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "0" Then
                                    Value = False
                                End If
                            End If
                            chromeBrowser.CoreWebView2.Settings.IsGeneralAutofillEnabled = Value

                        Case "--cos-hiddenpdftoolbaritems"
                            ' ---- Type: Wert ( all | save | none ), Default: none, Name sets HiddenPdfToolbarItems
                            If Not String.IsNullOrEmpty(cl.value) Then
                                ' Only "all", "save" and "none" change the PDF toolbar mask; any
                                ' other value leaves the WebView2 default.
                                If cl.value = "all" Then
                                    chromeBrowser.CoreWebView2.Settings.HiddenPdfToolbarItems = &B1111111111111
                                ElseIf cl.value = "save" Then
                                    chromeBrowser.CoreWebView2.Settings.HiddenPdfToolbarItems = &B111000000111
                                ElseIf cl.value = "none" Then
                                    chromeBrowser.CoreWebView2.Settings.HiddenPdfToolbarItems = 0
                                End If
                            End If

                        Case "--cos-ispasswordautosaveenabled"
                            ' ---- Type: bool, Default: false, Name sets IsPasswordAutosaveEnabled
                            Dim Value As Boolean = False
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "1" Then
                                    Value = True
                                End If
                            End If
                            chromeBrowser.CoreWebView2.Settings.IsPasswordAutosaveEnabled = Value

                        Case "--cos-isstatusbarenabled"
                            ' ---- Type: bool, Default: true, Name sets IsStatusBarEnabled
                            Dim Value As Boolean = True
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "0" Then
                                    Value = False
                                End If
                            End If
                            chromeBrowser.CoreWebView2.Settings.IsStatusBarEnabled = Value

                        Case "--cos-isswipenavigationenabled"
                            ' ---- Type: bool, Default: true, Name sets IsSwipeNavigationEnabled
                            Dim Value As Boolean = True
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "0" Then
                                    Value = False
                                End If
                            End If
                            chromeBrowser.CoreWebView2.Settings.IsSwipeNavigationEnabled = Value

                        Case "--cos-aredefaultscriptdialogsenabled"
                            ' ---- Type: bool, Default: true, Name sets AreDefaultScriptDialogsEnabled
                            Dim Value As Boolean = True
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "0" Then
                                    Value = False
                                End If
                            End If
                            chromeBrowser.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = Value

                        ' This only ever switches the flag on; a later restart with "0" does not
                        ' clear a flag that is already true.
                        Case "--cos-disabletaskmanager"
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "1" Then
                                    enadisaTaskManager = True
                                End If
                            End If

                        Case Else

                    End Select
                Else
                    Select Case cl.parameter.ToLower
                        ' The pinch option is honoured only with value "1", and then both zoom
                        ' control and pinch zoom are turned off.
                        Case "--disable-pinch"
                            If Not String.IsNullOrEmpty(cl.value) Then
                                If cl.value = "1" Then
                                    With chromeBrowser.CoreWebView2.Settings
                                        .IsZoomControlEnabled = False
                                        .IsPinchZoomEnabled = False
                                    End With
                                End If
                            End If

                    End Select
                End If
            Next

            ' Page script can reach this VI2VP instance under the name "vi2vp".
            chromeBrowser.CoreWebView2.AddHostObjectToScript("vi2vp", New VI2VP)
            ' Layout is suspended while the control is docked and added, so BrowserP lays out once
            ' at ResumeLayout.
            BrowserP.SuspendLayout()

            ' ---- Web Browser
            chromeBrowser.Dock = DockStyle.Fill
            BrowserP.Controls.Add(chromeBrowser)

            ' ---- URL in Browser laden
            Dim startUri As Uri = New Uri(Player.loadurl)
            ' A malformed or relative loadurl throws in the Uri constructor. It ends in the catch
            ' block, which skips the config upload and the task manager step.
            chromeBrowser.Source = startUri

            BrowserP.ResumeLayout(True)

            ' ---- ButtomBar-Div mit einstellen, da an der Größe Scrollbar erkennbar ist, daß der Buttombar-Inhalt auch angezeigt werden soll
            ButtonP.Width = BrowserP.Width

            If Player.enableConfigManagement Then
                UploadConfig_Screens()
            End If

            ' This runs only after a "--cos-disabletaskmanager" entry with value "1" was seen in
            ' the second pass, or the flag was already set.
            If enadisaTaskManager Then
                DisableTaskManager()
            End If

        Catch ex As Exception
            ' Logs at most two exception levels, preferring the innermost message. An exception
            ' with an empty message is swallowed without any log entry.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function


    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so callers continue immediately. When SendCD_StopCEF
    ''' is true, the failure status is reported and awaited before the browser is stopped, so the
    ''' report goes out while the browser is still running.
    ''' </summary>
    Public Async Sub Restart(Caller As String, SendCD_StopCEF As Boolean)
        Try

            If SendCD_StopCEF Then
                Dim StatusJSON As New DCRStatusJSON
                StatusJSON.cr_error = "Restart Vplayer wegen Call von " & Caller
                ' Date.Now.ToString uses the current culture's format, so the timestamp text
                ' depends on the machine settings.
                StatusJSON.cr_errortimestamp = Date.Now.ToString
                WriteError(StatusJSON.cr_error)
                Await SendStatus2CD(StatusJSON)

                KillAllChrome4URL()
                Await StopCEF()
            End If

            If SerCommList.Count > 0 Then
                ' Each serial device is closed before the process relaunches.
                For Each dev As SerComm In SerCommList
                    dev.Close()
                Next
            End If

            ' The flag is set before Restart and Exit run, so code that reads it during shutdown
            ' already sees true.
            forceShutdown = True

            ' The exit code 1 marks this process end as a restart rather than a normal exit.
            Environment.ExitCode = 1

            ' Application.Restart starts a new instance and closes this one; the following Exit
            ' makes sure the message loop ends.
            Application.Restart()

            Application.Exit()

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
    ''' Recreates only the browser control inside the running process, unlike Restart, which
    ''' relaunches the whole application. Like Restart it is an Async Sub, so callers cannot await
    ''' the new browser.
    ''' </summary>
    Public Async Sub RestartWV2()
        Try
            Dim StatusJSON As New DCRStatusJSON
            StatusJSON.cr_error = "Restart MIS JS Base WebView2"
            StatusJSON.cr_errortimestamp = Date.Now.ToString
            WriteError(StatusJSON.cr_error)
            Await SendStatus2CD(StatusJSON)

            KillAllChrome4URL()

            ' ---- Browser-Element vor dem Stop entkoppeln
            ' ---- Parent entkoppeln
            BrowserP.Controls.Remove(chromeBrowser)

            If chromeBrowser IsNot Nothing Then
                chromeBrowser.Stop()
                ' Detaching these handlers keeps the disposed instance from calling back into the
                ' form. InitializeCEF attaches them again to the new instance.
                RemoveHandler chromeBrowser.CoreWebView2InitializationCompleted, AddressOf chromeBrowser_CoreWebView2InitializationCompleted
                RemoveHandler chromeBrowser.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                RemoveHandler chromeBrowser.NavigationCompleted, AddressOf chromeBrowser_NavigationCompleted
                RemoveHandler chromeBrowser.KeyDown, AddressOf chromeBrowser_KeyDown

                chromeBrowser.Dispose()
                ' Setting the field to Nothing lets the null check above protect a repeated call
                ' that happens before InitializeCEF has assigned a new control.
                chromeBrowser = Nothing
            End If

            ' The flag is cleared before reinitializing, so code that checks it treats the browser
            ' as not ready until the new one is up.
            CEFSharpInitialized = False

            ' ---- Embedded browser neu initialisieren
            Await InitializeCEF()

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


End Class
