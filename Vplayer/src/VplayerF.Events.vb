' Event handlers for a form that hosts a WebView2 browser. A "click" message posted by the page
' makes the form call the page's interactive() script. A browser process failure is logged in
' detail, read through reflection, and a short summary is placed in the DCR status and sent to the
' webserver. Display changes re-check the screens, may reload the page and re-upload the hardware
' config. Closing the form first asks AllowShutdown, and the device-ID event reports the local IP
' to the action server.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Wir erhalten hier die Nachrichten vom Content zurück
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    Private Async Sub allCB_WebMessageReceived(sender As Object, args As CoreWebView2WebMessageReceivedEventArgs)
        'Vereinfachter Aufruf der JS Funktion 
        Try
            ' WebMessageAsJson gives the posted message as JSON text, so a page that posts
            ' {type:"click"} yields an object string that maps onto FramePostMessage.
            Dim jsonString As String = args.WebMessageAsJson
            Dim FramePostMessage As FramePostMessage = JsonConvert.DeserializeObject(Of FramePostMessage)(jsonString)
            ' A message that does not deserialize to an object, or has no type, is dropped without
            ' logging.
            If FramePostMessage Is Nothing OrElse String.IsNullOrEmpty(FramePostMessage.type) Then Exit Sub
            ' The type is lowercased before comparing, so "Click" and "CLICK" also run the page
            ' function.
            If FramePostMessage.type.ToLower = "click" Then
                Dim ret As String = Await Me.chromeBrowser.CoreWebView2?.ExecuteScriptAsync("interactive()")
            End If
        Catch ex As Exception
            ' Only non-empty messages are logged. With nested exceptions, the deepest of at most
            ' two inner levels is reported: the inner-inner message if it exists, otherwise the
            ' inner message.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
    End Sub

    Private Async Sub chromeBrowser_ProcessFailed(sender As Object, e As CoreWebView2ProcessFailedEventArgs)
        Try
            ' Sammle viele Detailinformationen von e und CoreWebView2 für eine gute Fehlertriage 
            Dim nowUtc As String = DateTime.UtcNow.ToString("o")
            ' Reads a property by name through reflection, so a property the loaded SDK lacks
            ' gives Nothing instead of a compile-time dependency. A getter that throws gives "",
            ' and a Nothing object also gives "".
            Dim SafeGet As Func(Of Object, String, Object) = _
                Function(o, propName)
                    Try
                        If o Is Nothing Then Return ""
                        Return o.[GetType]().GetProperty(propName)?.GetValue(o)
                    Catch
                        ' Bei NotImplementedException oder Fehler leeren String zurückgeben 
                        Return ""
                    End Try
                End Function

            ' Turns Nothing into "", so the later comparisons with "" treat missing and empty
            ' values the same way.
            Dim SafeStr As Func(Of Object, String) = _
                Function(v)
                    If v Is Nothing Then Return ""
                    Return v.ToString()
                End Function

            Dim sbProc As New StringBuilder()
            sbProc.AppendLine("=== WebView2 ProcessFailed (Prozessfehler) ===")
            ' The round-trip "o" format is ISO 8601 with fractional seconds and a Z suffix. The
            ' same string becomes cr_errortimestamp, so the log and the report carry an identical
            ' time.
            sbProc.AppendLine("TimestampUTC = " & nowUtc)

            ' Bekannte Eigenschaften (sicher mittels Reflection auslesen) 
            Dim fKind As String = SafeStr(SafeGet(e, "ProcessFailedKind"))
            Dim fExit As String = SafeStr(SafeGet(e, "ExitCode"))
            Dim fReason As String = SafeStr(SafeGet(e, "Reason")) ' Nur in aktuellen SDKs verfügbar 
            Dim fDesc As String = SafeStr(SafeGet(e, "ProcessDescription")) ' außerprozesslicher iframe Fehler 

            sbProc.AppendLine("ProcessFailedKind = " & fKind)
            ' Optional fields are added only when non-empty, while ProcessFailedKind is always
            ' written, even if blank.
            If fExit <> "" Then sbProc.AppendLine("ExitCode = " & fExit)
            If fReason <> "" Then sbProc.AppendLine("Reason = " & fReason)
            If fDesc <> "" Then sbProc.AppendLine("ProcessDescription = " & fDesc)

            ' Betroffene Frames enumerieren (nützlich, wenn der Prozessabsturz einen externen iframe betrifft) 
            Try
                Dim framesObj As Object = SafeGet(e, "FrameInfosForFailedProcess")
                ' The collection is walked twice: first to count every frame, then to list details
                ' for at most ten. For example, 14 frames give "Count = 14" and the lines Frame[1]
                ' to Frame[10].
                If framesObj IsNot Nothing AndAlso TypeOf framesObj Is System.Collections.IEnumerable Then
                    Dim total As Integer = 0
                    For Each fi In CType(framesObj, System.Collections.IEnumerable)
                        total += 1
                    Next
                    sbProc.AppendLine("FrameInfosForFailedProcess.Count = " & total.ToString())
                    Dim idx As Integer = 0
                    For Each fi In CType(framesObj, System.Collections.IEnumerable)
                        idx += 1
                        ' Each frame field goes through SafeGet, so a frame object without Name,
                        ' Source or FrameId still produces a line with empty values.
                        Dim nm As String = SafeStr(SafeGet(fi, "Name"))
                        Dim src As String = SafeStr(SafeGet(fi, "Source"))
                        Dim fid As String = SafeStr(SafeGet(fi, "FrameId"))
                        sbProc.AppendLine("Frame[" & idx.ToString() & "]: Name = " & nm & "; Source = " & src & "; FrameId = " & fid)
                        If idx >= 10 Then Exit For ' Limit der Lesbarkeit des Inhalts halber 
                    Next
                End If
            Catch
                ' Frame-Enumeration im Fehlerfall ignorieren 
            End Try
            Try
                ' Each output step has its own Try, so a failure in debug output cannot stop
                ' WriteError or the webserver report.
                DebugWrite(GetCaller(), sbProc.ToString())
            Catch
                ' Niemals den eigentlichen Fehlerpfad stören 
            End Try

            Try
                WriteError(sbProc.ToString())
            Catch
                ' Niemals den eigentlichen Fehlerpfad stören 
            End Try
            ' Zusammenfassung für den Webserver erstellen
            Try
                ' DCR is created here if it does not exist yet. With kind BrowserProcessExited and
                ' exit code 5, cr_error becomes "WV2 ProcessFailed: BrowserProcessExited (ExitCode
                ' 5)"; with no exit code, the bracketed part is left out.
                If Me.DCR Is Nothing Then Me.DCR = New DCRStatusJSON()
                Me.DCR.cr_error = "WV2 ProcessFailed: " & fKind & If(fExit <> "", " (ExitCode " & fExit & ")", "")
                Me.DCR.cr_errortimestamp = nowUtc
                ' Task.Run starts the upload on the thread pool without awaiting it, so the
                ' handler does not wait for the network.
                Task.Run(AddressOf Me.SendDiagnosticsToWebserver)
            Catch
                ' Niemals den eigentlichen Fehlerpfad stören 
            End Try
        Catch ex As Exception
            Try
                ' The full exception text, with its stack trace, is written first and then the
                ' shorter message line in the common format.
                WriteError("chromeBrowser_ProcessFailed handler threw: " & ex.ToString())
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                    End If
                End If
            Catch
            End Try
        End Try

    End Sub

    Public Async Sub DisplaySettingsChanged(sender As Object, e As EventArgs)
        Try
            ' The whole reaction is gated by Player.EnableDisplayInterrupt; when it is off, the
            ' change is only logged.
            If Player.EnableDisplayInterrupt Then
                WriteError("An mindestens einem der angeschlossenen Monitore haben sich die DisplaySettings geändert.")
                Dim displayStatus As String = CheckScreens()
                ' CheckScreens returns "false" when the configuration could not be read, "true"
                ' when all displays are present, and otherwise the numbers of the missing
                ' displays.
                Select Case displayStatus
                    Case "false"
                        ScreenState = False
                        WriteError($"DisplayStatus nach CheckScreens: {displayStatus} bedeutet: Fehler beim Ermitteln der Konfiguration")
                    Case "true"
                        ScreenState = True
                        ' The screens are not set up again while PlayerIsStarting is true.
                        If Not PlayerIsStarting Then Await SetCosScreens(True)
                        ' Exit Select leaves only the Select block, so when the browser is
                        ' missing, ScreenState stays True and UploadConfig_hw still runs.
                        If chromeBrowser Is Nothing Then Exit Select 'nicht gestartet
                        ' F5 Reload auf die Platzhalterseite um sich von der Displaystate 
                        ' "vollständig" lösen zu können
                        WriteError($"DisplayStatus nach CheckScreens: {displayStatus} bedeutet: Alle Displays vollständig --> Reload URL (F5)")

                        LoadURL(Nothing)

                    Case Else
                        ScreenState = False
                        WriteError($"DisplayStatus nach CheckScreens: Der/die Displays mit der Nummer {displayStatus} fehlen. --> nichts tun. Warten auf Vollständigkeits Event")
                End Select
                displayStatus = Nothing
                ' The hardware config is uploaded after every branch, including the "false" and
                ' missing-display cases.
                UploadConfig_hw(True)

            Else
                WriteError("An mindestens einem der angeschlossenen Monitore haben sich die DisplaySettings geändert. --> !!ABER DisplaySettingsChanged Disabled --> nichts tun")

            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
            ' Any exception while handling the change leads to ClearCache, with a reason string
            ' that names this handler.
            WriteError($"DisplaySettingsChanged: Aufgrund einer Exception wird der Cache gelöscht und der VPlayer neu gestartet")
            ClearCache("DisplaySettingsChanged: Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Wird beim Beenden des VPlayers aufgerufen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub VplayerF_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' When AllowShutdown returns False, e.Cancel is set before any Await, so the form sees
            ' the cancellation and stays open.
            If AllowShutdown() Then
                ' The task manager is enabled again only when the enadisaTaskManager flag is set.
                If enadisaTaskManager Then EnableTaskManager()
                If SerCommList.Count > 0 Then
                    ' Each entry in SerCommList is closed before the browser processes are ended.
                    For Each sc In SerCommList
                        sc.Close()
                    Next
                End If
                ' The Chrome processes are killed first, then StopCEF is awaited.
                KillAllChrome4URL()

                Await StopCEF()

            Else
                e.Cancel = True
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

    Public Async Function GotDeviceID(sender As Object, e As EventArgs) As Task
        Try

            ' The IP report runs only when StartWCFService is on and an ActionServer is
            ' configured; otherwise the method returns without a request.
            If Me.Player.StartWCFService Then
                If String.IsNullOrEmpty(Me.Player.ActionServer) Then Exit Function
                DebugWrite(NameOf(GotDeviceID), $"PlayerID {PlayerID} Event erhalten.")
                Using client As New HttpClient()
                    Try
                        Dim PlayerIP As String = GetLocalIPAddress()
                        If Not String.IsNullOrEmpty(PlayerIP) Then
                            DebugWrite(NameOf(GotDeviceID), $"PlayerIP {PlayerIP} im CP eintragen...")
                            ' The IP is stored on the form before the request, so it is kept even
                            ' if the upload fails.
                            Me.PlayerIP = PlayerIP
                            client.DefaultRequestHeaders.Accept.Clear()
                            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            ' The server name is resolved through GetIP4DNSName and used as the
                            ' host of a plain HTTP URL.
                            Dim urlString As String = $"http://{GetIP4DNSName(Me.Player.ActionServer)}/CPDManagement/SetVplayerIP"
                            Dim uriBuilder As New UriBuilder(urlString) With {
                                .Query = $"deviceid={Uri.EscapeDataString(If(Convert.ToString(Me.PlayerID), ""))}&ip={Uri.EscapeDataString(PlayerIP)}&playername={Uri.EscapeDataString(If(Me.Player.name, ""))}"
                            }
                            Dim response As HttpResponseMessage = Await client.GetAsync(uriBuilder.ToString)
                            ' A non-success status is only logged; the request is not retried.
                            If response.IsSuccessStatusCode Then
                                DebugWrite(NameOf(GotDeviceID), "PlayerIP erfolgreich dem CP übergeben")
                            Else
                                WriteError("GotDeviceID: Fehler beim Übertragen der IP an den CP")
                            End If
                        Else
                            WriteError("GotDeviceID: Die IP Adresse ist null oder leer")
                        End If
                    Catch ex As Exception
                        ' Errors from the IP lookup and the request are caught here, so the outer
                        ' Catch handles only errors raised before the HttpClient is used.
                        If Not String.IsNullOrEmpty(ex.Message) Then
                            If ex.InnerException IsNot Nothing Then
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                            Else
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                            End If
                        End If
                    End Try
                End Using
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
    End Function

End Class
