' Event handlers and helpers for the player form. Keyboard shortcuts and context-menu clicks route
' to reload, activation, diagnostics and exit actions. WebView2 frame and new-window events keep
' the CBIFrames list and the popup windows in step with the browser: frames are registered on
' creation and unregistered on destruction with the same four handlers, and popup requests become
' serialized data4url entries for StartChrome4URL. The helpers parse credential files, check
' elevation, map source paths into ExeDir, clean up stale update marker files, watch the
' full-screen browser size, and resolve DNS names to IPs that answer a ping, cached in IpAddrList
' and persisted to IpAddrFile.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Principal
Imports pellaVik
Imports Microsoft.Web.WebView2.Core
Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Dispatches function keys to player actions, matching on the full KeyData value. Any modifier
    ''' held, such as Shift+F9, gives a different KeyData and falls through to Case Else unhandled.
    ''' A null event or a zero KeyData is ignored.
    ''' </summary>
    Private Sub chromeBrowser_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e IsNot Nothing AndAlso e.KeyData <> 0 Then
                Select Case e.KeyData

                    Case Keys.F1    'Help
                        ShowHelp()
                    Case Keys.F2    'Cursor On/Off
                        ChangeCursor(False)
                    Case Keys.F6    'Screenauflösung und vREZ verwenden
                        DisplayCom()
                    Case Keys.F7    'Screenauflösung anzeigen
                        DisplayData()
                    Case Keys.F8 'DevTools    
                        ' CEFSharpInitialized gates access to CoreWebView2, which is not usable
                        ' before the browser has finished initializing; the same check guards
                        ' devtoolsB_Click.
                        If CEFSharpInitialized Then chromeBrowser.CoreWebView2.OpenDevToolsWindow()

                    Case Keys.F9    'URL neu aufruf und FS versuch wieder herzustellen
                        ' Nothing makes LoadURL reload rather than navigate to a new address;
                        ' F5B_Click makes the same call.
                        LoadURL(Nothing)
                    Case Keys.F10 ' Alles starten: chkConnection, ggf. Watchdog
                        ' Toggles activation only when AllowShutdown agrees. isShutdown is cleared
                        ' in either case, so F10 always withdraws a pending shutdown state.
                        If AllowShutdown() Then SetActivate("toggle")
                        isShutdown = False
                    Case Keys.F11 'Beenden Taste
                        ExitB_Click(Nothing, Nothing)
                    Case Else

                End Select
            End If
        Catch ex As Exception
            ' Shared error pattern: exceptions with an empty message are not logged. Otherwise the
            ' log line carries the caller tag and the message. With an inner exception it adds the
            ' inner exception's own inner message when there is one, else the inner message, so at
            ' most two levels are inspected.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("chromeBrowser_KeyDown")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("chromeBrowser_KeyDown")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Registers each new frame once in CBIFrames, keyed by FrameId, and hooks its navigation,
    ''' DOM-ready, destroy and message events. theCBFrame_Destroyed removes exactly these four
    ''' handlers, so adding a handler here needs a matching RemoveHandler there.
    ''' </summary>
    Private Sub chromeBrowser_FrameCreated(sender As Object, args As CoreWebView2FrameCreatedEventArgs)
        Try
            Dim frame As Microsoft.Web.WebView2.Core.CoreWebView2Frame = args.Frame

            ' A FrameId of 0 is not treated as a real frame, and an id already in the list is
            ' skipped. This keeps a repeated event from attaching the handlers twice, which would
            ' fire each of them twice per event.
            If frame IsNot Nothing AndAlso frame.FrameId <> 0 Then
                Dim theCBframe As cosIFrame = CBIFrames.Find(Function(x) x.wv2IFrame.FrameId = frame.FrameId)

                If theCBframe Is Nothing Then

                    AddHandler frame.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                    AddHandler frame.DOMContentLoaded, AddressOf theCBFrame_DOMContentLoaded
                    AddHandler frame.Destroyed, AddressOf theCBFrame_Destroyed

                    AddHandler frame.WebMessageReceived, AddressOf allCB_WebMessageReceived

                    ' An unnamed frame falls back to the Source of the sender CoreWebView2, so the
                    ' stored URL is then the top-level document's address rather than the frame's
                    ' own.
                    Dim CBframeSrc As String = frame.Name
                    If String.IsNullOrEmpty(CBframeSrc) Then
                        Dim wv2 As Microsoft.Web.WebView2.Core.CoreWebView2 = sender
                        If wv2 IsNot Nothing Then
                            If Not String.IsNullOrEmpty(wv2.Source) Then CBframeSrc = wv2.Source
                        End If
                    End If

                    Dim cbi As New cosIFrame With {.wv2IFrame = frame, .URL = CBframeSrc}

                    CBIFrames.Add(cbi)

                    DebugWrite(GetCaller("chromeBrowser_FrameCreated"), String.Format("chromeBrowser_FrameCreated: iFrame added: FrameId: {0}, Name: {1}", frame.FrameId.ToString, frame.Name))

                End If

            End If


        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("chromeBrowser_FrameCreated")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("chromeBrowser_FrameCreated")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Intercepts every new-window request. Because Handled is set in Finally, WebView2 never opens
    ''' its own window: a request either becomes a popup started through StartChrome4URL or is
    ''' dropped, including when an exception is logged.
    ''' </summary>
    Private Sub b4u_NewWindowsRequested(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NewWindowRequestedEventArgs)

        Try
            Dim wv2 As Microsoft.Web.WebView2.Core.CoreWebView2 = sender

            Dim popurl As String = e.Uri  ' der link der angeklickt wurde, also das was weitergeöffnet wird = neuer Fensterinhalt

            Dim callingurl As String = e.OriginalSourceFrameInfo.Source.ToLower ' source url

            'Popup soll nur geöffnet werden, wenn die calling url nicht die popurl ist !!!
            DebugWrite(GetCaller("b4u_NewWindowsRequested"), String.Format("popurl: {0}, callingurl: {1}", popurl, callingurl))

            If Not String.IsNullOrEmpty(popurl) Then
                If popurl.ToLower <> callingurl Then 'Kein Popup wenn die calling url die popurl ist !!!

                    ' The lookup matches x.url against the lowercased caller, so a list entry
                    ' stored with uppercase letters is only found through the GetWV2BU fallback.
                    ' When both fail, the request is only logged.
                    Dim callingb4u As data4url = B4UrlList.Find(Function(x) x.url = callingurl)
                    If callingb4u Is Nothing Then callingb4u = GetWV2BU(callingurl)
                    If callingb4u IsNot Nothing Then

                        ' Only entries with usepopup open a window. The new popup is an entry of
                        ' its own (its url as id) whose popid is the caller's MainBID; it reuses
                        ' the caller's position, size and macrotext.
                        If callingb4u.usepopup Then
                            'New PopUp        

                            Dim neupopup As New data4url With {
                                .id = popurl,
                                .popid = callingb4u.MainBID,
                                .url = popurl,
                                .x = callingb4u.x,
                                .y = callingb4u.y,
                                .width = callingb4u.width,
                                .height = callingb4u.height,
                                .macrotext = callingb4u.macrotext,
                                .isPopup = True
                            }

                            ' Keeps the root page of a popup chain. A caller without sourceurl
                            ' becomes the root itself. A caller that is already a popup passes its
                            ' own sourceurl on, so with A opening B opening C, both B and C record
                            ' A.
                            If String.IsNullOrEmpty(callingb4u.sourceurl) Then
                                neupopup.sourceurl = callingb4u.url
                                neupopup.callingurl = callingurl
                            Else
                                neupopup.sourceurl = callingb4u.sourceurl
                                neupopup.callingurl = callingurl
                            End If

                            DebugWrite(GetCaller("b4u_NewWindowsRequested"), String.Format("New Popup url: {0}", popurl))

                            ' The popup entry is sent as compact JSON with null properties left
                            ' out, so fields not set above do not appear in the string given to
                            ' StartChrome4URL.
                            Dim options As New Newtonsoft.Json.JsonSerializerSettings With {
                                .Formatting = Newtonsoft.Json.Formatting.None,
                                .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                            }

                            ' With leaveallpopup on the caller, earlier popups stay open and the
                            ' new flag is inherited. Otherwise StopPopup4ID closes the popups for
                            ' the caller's id before the new one starts, so only one remains.
                            If callingb4u.leaveallpopup Then
                                neupopup.leaveallpopup = True
                            Else
                                'Not Leaveallpopup: Make sure all popup with same id are closed
                                neupopup.leaveallpopup = False
                                StopPopup4ID(callingb4u.id)

                            End If

                            Dim JsonString As String = Newtonsoft.Json.JsonConvert.SerializeObject(neupopup, options)

                            StartChrome4URL(JsonString)

                        End If


                    Else
                        DebugWrite(GetCaller("b4u_NewWindowsRequested"), String.Format("B4U not found in List. No New URL started :popurl: {0}, callingurl: {1}", popurl, callingurl))

                    End If
                End If
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("b4u_NewWindowsRequested")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("b4u_NewWindowsRequested")))
                End If
            End If
        Finally
            e.Handled = True
        End Try
    End Sub

    ''' <summary>
    ''' Undoes chromeBrowser_FrameCreated for a frame that reports IsDestroyed. It detaches the four
    ''' handlers, kills the frame's fschedule, and drops the cosIFrame from CBIFrames. A frame not
    ''' in the list, or not yet destroyed, is left alone.
    ''' </summary>
    Private Sub theCBFrame_Destroyed(sender As Object, e As Object)
        Try
            Dim frame As CoreWebView2Frame = sender
            If frame IsNot Nothing Then
                If frame.IsDestroyed Then
                    Dim theCBframe As cosIFrame = CBIFrames.Find(Function(x) x.wv2IFrame.FrameId = frame.FrameId)

                    If theCBframe IsNot Nothing Then

                        RemoveHandler theCBframe.wv2IFrame.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                        RemoveHandler theCBframe.wv2IFrame.DOMContentLoaded, AddressOf theCBFrame_DOMContentLoaded
                        RemoveHandler theCBframe.wv2IFrame.Destroyed, AddressOf theCBFrame_Destroyed
                        RemoveHandler frame.WebMessageReceived, AddressOf allCB_WebMessageReceived

                        ' fschedule is killed and then cleared before the list entry goes, so no
                        ' schedule keeps running for a frame that no longer exists.
                        If theCBframe.fschedule IsNot Nothing Then
                            theCBframe.fschedule.kill()
                            theCBframe.fschedule = Nothing
                        End If

                        CBIFrames.Remove(theCBframe)

                        DebugWrite(GetCaller("theCBFrame_Destroyed"), String.Format("theCBFrame_Destroyed: iFrame removed: FrameId: {0}, Name: {1}", theCBframe.wv2IFrame.FrameId.ToString, theCBframe.wv2IFrame.Name))
                    End If

                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("theCBFrame_Destroyed")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("theCBFrame_Destroyed")))
                End If
            End If
        End Try
    End Sub

#Region "Display Settings"
    ''' <summary>
    ''' Layout is suspended for the whole interactive resize and resumed once at ResizeEnd with an
    ''' immediate layout pass, instead of relaying out at every drag step. The two handlers must
    ''' stay paired, or layout stays suspended.
    ''' </summary>
    Private Sub me_ResizeBegin(sender As Object, args As System.EventArgs)
        Me.SuspendLayout()
    End Sub
    Private Sub me_ResizeEnd(sender As Object, args As System.EventArgs)
        Me.ResumeLayout(True)
    End Sub
#End Region

#Region "Helper"

    ''' <summary>
    ''' Runs when the page signals it is ready. It activates the player, ends the starting phase by
    ''' clearing PlayerIsStarting, and passes Player.LogSeverity to the page's DebugLevelFromVP
    ''' function so the page logs at the player's level.
    ''' </summary>
    Public Sub VIDocumentReady(sender As Object, e As System.EventArgs)

        Try
            DebugWrite("VIDocumentReady", "Event erhalten --> Aktivieren")
            SetActivate("true")
            PlayerIsStarting = False
            ExecuteJSinMainUI(chromeBrowser, $"DebugLevelFromVP('{Player.LogSeverity}');")

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("VIDocumentReady")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("VIDocumentReady")))
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads user name and password from a text file and returns them as a tuple, using Nothing for
    ''' any value not found. If reading fails, the error is logged and the values found so far are
    ''' returned, so a missing file gives (Nothing, Nothing).
    ''' </summary>
    Private Function ParseCredentialsFile(filePath As String) As (String, String)


        Dim _username As String = Nothing
        Dim _passwd As String = Nothing

        Try
            ' Liest alle Zeilen aus der angegebenen Datei
            Dim allLines As String() = File.ReadAllLines(filePath)

            ' Entferne leere Zeilen
            Dim cleanedLines As List(Of String) = allLines.Where(Function(l) Not String.IsNullOrWhiteSpace(l)).ToList()

            ' Keys are matched case-insensitively after trimming. A later line with the same kind
            ' of key overwrites an earlier one, so "user=a" followed by "name=b" yields "b".
            For Each line As String In cleanedLines
                Dim trimmedLine As String = line.Trim()

                ' Suche nach dem ersten Gleichheitszeichen (=)
                Dim equalSignIndex As Integer = trimmedLine.IndexOf("="c)

                ' An index of 0 means the line starts with "=", so it has an empty key and is
                ' ignored. A line with no "=" gives -1 and is ignored here too, but it can still
                ' be picked up by the positional fallback below.
                If equalSignIndex > 0 Then ' Stellt sicher, dass der Schlüssel nicht leer ist
                    Dim key As String = trimmedLine.Substring(0, equalSignIndex).Trim().ToLowerInvariant() ' Normalisieren auf Kleinbuchstaben
                    Dim value As String = trimmedLine.Substring(equalSignIndex + 1).Trim()

                    If key = "user" OrElse key = "username" OrElse key = "name" Then
                        _username = value
                    ElseIf key = "pass" OrElse key = "password" Then
                        _passwd = value
                    End If
                End If
            Next

            ' Fallback: Wenn kein Benutzername/Passwort über "key=value" gefunden wurde,
            ' wird davon ausgegangen, dass die ersten beiden gültigen Zeilen die Werte enthalten.
            If String.IsNullOrWhiteSpace(_username) AndAlso cleanedLines.Count >= 1 Then
                ' Positional fallback, applied to each value separately: in a file holding only
                ' "alice" and "secret" on two lines, the username becomes "alice" and the password
                ' "secret". In a file holding only "pass=secret", the username becomes the whole
                ' line "pass=secret", because the first cleaned line is used as is.
                _username = cleanedLines(0).Trim()
            End If

            If String.IsNullOrWhiteSpace(_passwd) AndAlso cleanedLines.Count >= 2 Then
                _passwd = cleanedLines(1).Trim()
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("ParseCredentialsFile")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("ParseCredentialsFile")))
                End If
            End If
        End Try

        ' Gibt ein Tupel (Tuple) mit Benutzername und Passwort zurück
        Return (_username, _passwd)
    End Function

    ''' <summary>
    ''' Copies a string into a read-only SecureString character by character. Nothing yields an
    ''' empty, read-only instance. If an error occurs before MakeReadOnly, the partly filled and
    ''' still writable instance is returned after logging.
    ''' </summary>
    Private Function ToSecureString(value As String) As SecureString
        Dim secure As New SecureString()
        Try
            If value IsNot Nothing Then
                For Each c As Char In value
                    secure.AppendChar(c)
                Next
            End If
            secure.MakeReadOnly() ' Wichtig nach dem Befüllen
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("ToSecureString")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("ToSecureString")))
                End If
            End If
        End Try

        Return secure
    End Function

    ''' <summary>
    ''' Prüft, ob der aktuelle Benutzer in der lokalen Administratoren-Gruppe ist.
    ''' </summary>
    Private Function IsUserInAdminGroup() As Boolean
        ' Checks whether the current Windows identity's token holds the built-in Administrators
        ' role. An exception is logged and counts as False.
        Try
            Dim identity = WindowsIdentity.GetCurrent()
            Dim principal = New WindowsPrincipal(identity)
            Return principal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("IsUserInAdminGroup")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("IsUserInAdminGroup")))
                End If
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prüft, ob der Prozess mit erhöhten Rechten (elevated) läuft.
    ''' </summary>
    Private Function IsProcessElevated() As Boolean
        ' Queries the current process token with GetTokenInformation for the elevation class held
        ' in TokenElevationInformation, reading a 4-byte integer where nonzero means elevated.
        ' When the call returns False or throws, it falls back to the admin-group check, so a
        ' failed query can still yield True for an administrator.
        Try
            Dim identity = WindowsIdentity.GetCurrent()
            Dim TokenElevationInformation As Integer = 20
            Dim TokenElevationInformationSize As Integer = 4
            Dim returnLength As Integer = 0
            ' The unmanaged buffer is freed in the inner Finally, which also runs on the early
            ' Return, so no path leaks it.
            Dim pElevation As IntPtr = Marshal.AllocHGlobal(TokenElevationInformationSize)

            Try
                If GetTokenInformation(identity.Token, TokenElevationInformation, pElevation, TokenElevationInformationSize, returnLength) Then
                    Dim isElevated As Boolean = Marshal.ReadInt32(pElevation) <> 0
                    Return isElevated
                End If
            Finally
                Marshal.FreeHGlobal(pElevation)
            End Try

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("IsProcessElevated")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("IsProcessElevated")))
                End If
            End If
        End Try

        ' Alternative Methode, falls keine erhöhten Rechte vorhanden sind
        Return IsUserInAdminGroup()
    End Function


    ''' <summary>
    ''' Returns fullPath relative to root, or just the file name when root is empty or fullPath lies
    ''' outside it. On any error it returns "". Example: root "C:\src\" or "C:\src" with
    ''' "C:\src\sub\a.txt" gives "sub\a.txt"; "D:\other\a.txt" gives "a.txt".
    ''' </summary>
    Private Function GetRelativePath(root As String, fullPath As String) As String
        Dim result As String = ""

        Try

            ' Falls der Root-Pfad leer ist, geben wir den Dateinamen zurück
            If String.IsNullOrEmpty(root) Then
                ' With an empty root the directory part is discarded, so files of the same name
                ' from different folders map to the same result.
                result = Path.GetFileName(fullPath)
            Else
                ' Normalisiert den Root-Pfad, sodass er mit genau einem Trennzeichen endet
                root = Path.GetFullPath(root.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)) & Path.DirectorySeparatorChar

                ' Normalisiert den vollständigen Pfad
                fullPath = System.IO.Path.GetFullPath(fullPath)

                ' Prüft, ob der vollständige Pfad im Root-Pfad liegt
                If fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                    ' Gibt den relativen Pfad zurück
                    result = fullPath.Substring(root.Length).TrimStart(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
                Else
                    ' Falls der Pfad nicht im Root-Verzeichnis liegt, geben wir den Dateinamen zurück
                    result = Path.GetFileName(fullPath)
                End If
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("GetRelativePath")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("GetRelativePath")))
                End If
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Places a source file at the same relative location under ExeDir. Example: localsourceDir
    ''' "C:\src", file "C:\src\sub\a.txt" and ExeDir "D:\app" give "D:\app\sub\a.txt". A file
    ''' outside the source dir lands directly in ExeDir by its name. On error the result is "".
    ''' </summary>
    Private Function MapSourceFileToExeDir(localsourceDir As String, sourceFileFullPath As String) As String
        Dim result As String = ""

        Try

            ' Relativen Pfad hinzufügen, falls vorhanden
            Dim relativePath = GetRelativePath(localsourceDir, sourceFileFullPath)

            result = Path.Combine(ExeDir, relativePath)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("MapSourceFileToExeDir")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("MapSourceFileToExeDir")))
                End If
            End If
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Lösche vorhandenes Update File, wenn es älter als die angegebene Zeitspanne ist.
    ''' </summary>
    ''' <param name="WFFP"></param>
    ''' <param name="delayminutes"></param>
    Private Sub CheckUpdateFileCleanup(WFFP As String, Optional delayminutes As Integer = 15)

        ' The file is expected to contain a timestamp as text. It is deleted when that time plus
        ' delayminutes is already past, and also when the text cannot be parsed. Example with the
        ' default of 15: a stamp of 10:00 is deleted at 10:16 and kept at 10:14.
        Try
            If System.IO.File.Exists(WFFP) Then
                Try
                    ' Überprüfen, ob die Datei älter als delayminutes Minuten ist und ggf. löschen
                    Dim dateFFStr As String = System.IO.File.ReadAllText(WFFP)
                    Dim dateFF As DateTime
                    If DateTime.TryParse(dateFFStr, dateFF) Then
                        ' Compare below 0 means stamp plus delay is strictly earlier than now. A
                        ' stamp in the future therefore keeps the file until that future time plus
                        ' the delay.
                        If DateTime.Compare(dateFF.AddMinutes(delayminutes), DateTime.Now) < 0 Then
                            System.IO.File.Delete(WFFP)
                            WriteError($"CheckUpdateFileCleanup: deleted outdated {WFFP}")
                        End If
                    Else
                        System.IO.File.Delete(WFFP)
                        WriteError($"CheckUpdateFileCleanup: deleted outdated {WFFP} with invalid timestamp")

                    End If

                Catch ex As Exception
                    ' Fehlerbehandlung beim Löschen der Datei
                    WriteError($"CheckUpdateFileCleanup: Fehler beim Löschen des alten Update Files {WFFP}. Fehlermeldung: {ex.Message} ")
                End Try
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("CheckUpdateFileCleanup")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("CheckUpdateFileCleanup")))
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Has an event-handler signature, so it can run from a timer or event. In full-screen mode,
    ''' any difference between the browser control's size and DisplaysWidth/DisplaysHeight triggers
    ''' a reload. Example: a 1920x1040 control on a 1920x1080 display is reloaded. Outside
    ''' full-screen mode nothing is checked.
    ''' </summary>
    Public Sub Check4BrowserDisplaySize(sender As Object, e As EventArgs)
        ' Prüfung der Browser Display Size
        Try

            If chromeBrowser IsNot Nothing Then

                Dim actW As Integer = chromeBrowser.Width
                Dim actH As Integer = chromeBrowser.Height
                If IsFSMode Then
                    If actW <> DisplaysWidth OrElse actH <> DisplaysHeight Then
                        WriteError($"Check4BrowserDisplaySize ist gesetzt und es gab Unterschiede: chromeBrowser.Width: {actW}, chromeBrowser.Height: {actH}, DisplaysWith: {DisplaysWidth}, DisplaysHeight: {DisplaysHeight} --> Reload URL (F5)")
                        ' Only the reload is requested here. If the size stays different, every
                        ' later call logs and reloads again.
                        LoadURL(Nothing)
                    End If
                End If
            Else
                WriteError("Check4BrowserDisplaySize: chromeBrowser is null)")

            End If


        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("Check4BrowserDisplaySize")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("Check4BrowserDisplaySize")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a DNS name to an IP address that answers a ping, using IpAddrList as a cache. The
    ''' input is returned unchanged when it is empty, already an IP address, or no address answers.
    ''' Each ping waits up to 1000 ms, so the call blocks roughly one second per unreachable
    ''' address.
    ''' </summary>
    Public Function GetIP4DNSName(dnsname As String) As String
        ' Prüfen, ob der übergebene String ein DNS-Name ist
        Dim result As String = dnsname
        Dim ping As System.Net.NetworkInformation.Ping = Nothing

        Try

            Dim ipAddrListChanged As Boolean = False

            Dim isSuccessful As Boolean = False

            ' Prüfen, ob der Hostname eine gültige IP-Adresse ist
            Dim parsedAddress As IPAddress = Nothing
            ' Wenn es keine IP-Adresse ist, versuchen wir, den DNS-Namen in IP aufzulösen
            If Not String.IsNullOrEmpty(dnsname) AndAlso Not IPAddress.TryParse(dnsname, parsedAddress) Then

                ping = New System.Net.NetworkInformation.Ping()

                ' Versuchen, eine IP zu erhalten
                ' Prüfen, ob die Hostauflösung bereits in der ipaddrList gespeichert ist
                Dim existingEntry As ipaddr = IpAddrList.Find(Function(x) x.dnsname = dnsname)
                ' Cached addresses are tried in list order and the first reachable one wins, so
                ' index 0 acts as the preferred address.
                If existingEntry IsNot Nothing Then
                    For Each ipStr As String In existingEntry.ips 'Weil nicht erster Eintrag == Bevorzugte IP Adresse
                        If ping.Send(ipStr, 1000).Status = IPStatus.Success Then
                            result = ipStr
                            isSuccessful = True
                            Exit For
                        End If
                    Next

                    If Not isSuccessful Then
                        'Not IP in existing IpAddrList found and successful (Pingable): Try Hostaufllösung
                        Dim dnsEntry = System.Net.Dns.GetHostEntry(dnsname)
                        For Each hostIp As IPAddress In dnsEntry.AddressList
                            If ping.Send(hostIp, 1000).Status = IPStatus.Success Then
                                result = hostIp.ToString()
                                'Ok gefunden und pingbar: Jetzt ipaddrList ergänzen!
                                existingEntry.ips.Insert(0, hostIp.ToString)  'Als erstes eintragen
                                isSuccessful = True
                                ipAddrListChanged = True
                                WriteError($"GetIP4DNSName: DNSName: {dnsname}, IP in IpAddrList gefunden aber NICHT erfolgreich gepingt --> Hostauflösung hat IP: {hostIp} gefunden und erfolgreich gepingt")
                                Exit For
                            End If
                        Next

                    End If

                Else
                    'Keine existing DNSName gefunden: Hier darf es dann nur die erste Host IP Adresse geben
                    Dim newEntry As New ipaddr With {
                        .dnsname = dnsname
                    }

                    ' For a name not yet cached, only IPv4 addresses are tried. The entry is added
                    ' to IpAddrList only once one of them answers, so a name with no reachable
                    ' address is not cached and is looked up again on every call.
                    Dim dnsEntry = System.Net.Dns.GetHostEntry(dnsname)
                    For Each hostIp As IPAddress In dnsEntry.AddressList.Where(Function(x) x.AddressFamily = AddressFamily.InterNetwork)
                        If ping.Send(hostIp, 1000).Status = IPStatus.Success Then
                            result = hostIp.ToString()
                            newEntry.ips.Add(hostIp.ToString())  'Als erstes eintragen
                            IpAddrList.Add(newEntry)
                            isSuccessful = True
                            ipAddrListChanged = True
                            WriteError($"GetIP4DNSName: DNSName: {dnsname}, Neuer DNSname --> Hostauflösung hat IP: {hostIp} gefunden und erfolgreich gepingt")
                            Exit For
                        End If
                    Next
                End If

                ' Any change rewrites the whole IpAddrList to IpAddrFile as indented JSON that
                ' includes nulls. A write failure is logged by the outer catch, but the in-memory
                ' list keeps the change and the found IP is still returned.
                If ipAddrListChanged Then
                    Dim options As New Newtonsoft.Json.JsonSerializerSettings With {
                            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Include,
                            .Formatting = Newtonsoft.Json.Formatting.Indented
                        }

                    'Die geänderte Liste in die Datei schreiben
                    Dim JsonString As String = Newtonsoft.Json.JsonConvert.SerializeObject(IpAddrList, options)
                    System.IO.File.WriteAllText(IpAddrFile, JsonString)

                End If

                If Not isSuccessful Then WriteError($"GetIP4DNSName: DNSName: {dnsname}, KEINE IP Adresse gefunden, die auch erfolgreich gepingt werden kann")
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("GetIP4DNSName")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("GetIP4DNSName")))
                End If
            End If
        Finally
            ' The Ping exists only on the DNS path, so the null-conditional call covers the early
            ' returns for empty input and literal IPs.
            ping?.Dispose()
        End Try

        Return result
    End Function


#End Region

#Region "ContextMenu"

    Private Sub GetDisplayDataB_Click(sender As Object, e As EventArgs) Handles GetDisplayDataB.Click
        DisplayData()
    End Sub

    ''' <summary>
    ''' Opens the WebView2 developer tools from the context menu, with the same initialization guard
    ''' as the F8 key.
    ''' </summary>
    Private Sub devtoolsB_Click(sender As Object, e As EventArgs) Handles devtoolsB.Click
        Try
            If CEFSharpInitialized Then
                chromeBrowser.CoreWebView2.OpenDevToolsWindow()
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("devtoolsB_Click")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("devtoolsB_Click")))
                End If
            End If
        End Try

    End Sub

    Public Sub SetFSB_Click(sender As Object, e As EventArgs) Handles SetFSB.Click
    End Sub


    ''' <summary>
    ''' Restarts the application, passing its own name as the reason tag.
    ''' </summary>
    Private Sub RestartAppB_Click(sender As Object, e As EventArgs) Handles RestartAppB.Click
        Restart("RestartAppB_Click", True)
    End Sub

    Private Sub F5B_Click(sender As Object, e As EventArgs) Handles F5B.Click
        LoadURL(Nothing)
    End Sub

    Private Sub GoURLB_Click(sender As Object, e As EventArgs) Handles GoURLB.Click
        ' Navigates to the address typed in URLTB, unlike F5B which passes Nothing to reload.
        LoadURL(URLTB.Text)
    End Sub

    Private Sub ScreenshotB_Click(sender As Object, e As EventArgs) Handles ScreenshotB.Click
        GetScreenshot()
    End Sub

    Private Sub AliveL_Click(sender As Object, e As EventArgs) Handles AliveL.Click
        ' Yellow marks the label as clicked before StartStopAliveQueue toggles the alive queue.
        AliveL.BackColor = Color.Yellow
        StartStopAliveQueue("toggle")
    End Sub

    Private Sub ActivateB_Click(sender As Object, e As EventArgs) Handles ActivateB.Click
        SetActivate("true")
    End Sub

    Private Sub ResetB_Click(sender As Object, e As EventArgs) Handles ResetB.Click
        ' Asks ManageConfigFile to delete the configuration file, passing an empty second argument
        ' and "true" string flags for the last two.
        ManageConfigFile("delete", "", "true", "true")
    End Sub

#End Region

End Class
