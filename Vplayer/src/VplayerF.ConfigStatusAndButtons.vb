Imports System.Dynamic
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

#Region "Config management"

    ''' <summary>
    ''' todo "upload" posts the local config.json into the folder of url, "downloadcmd" stores url
    ''' (cosStart.txt) as CMDFile, "delete" removes the local config so that the next start falls
    ''' back to the cdpo URL. With restart "true" the player then restarts, with clearcache "true"
    ''' after leaving clearcache.txt for the next start. Errors are logged, never thrown.
    ''' </summary>
    Public Async Function ManageConfigFile(todo As String, url As String, restart As String, clearcache As String) As Task
        Try
            Select Case todo
                Case "upload"
                    Dim uriofconfig As Uri = Nothing
                    ' An upload needs both an existing local config and an absolute url. A
                    ' relative or empty url fails TryCreate, so nothing is sent and the Else
                    ' branch writes the error.
                    If File.Exists(ConfigFile) AndAlso Uri.TryCreate(url, UriKind.Absolute, uriofconfig) Then
                        ' A token is fetched only when none is held yet. It is sent in the request
                        ' body as hash, not as a header.
                        If String.IsNullOrEmpty(jwt) Then Await GetJWT()
                        ' The url is split into folder and file name. For the path
                        ' /devices/vp/ab12/config.json, RSSFeedPath becomes devices/vp/ab12
                        ' (leading slash trimmed) and RSSFeedName becomes config.json, the last
                        ' segment.
                        Dim myUploadData As New WebData With {
                            .RSSFeedPath = uriofconfig.AbsolutePath.Substring(0, uriofconfig.AbsolutePath.LastIndexOf("/"c)).TrimStart("/"c),
                            .RSSFeedName = uriofconfig.Segments.Last,
                            .XML = File.ReadAllText(ConfigFile, Encoding.UTF8),
                            .UserID = did,
                            .Customer = Customer,
                            .hash = jwt
                        }
                        ' The ExpandoObject wraps the WebData under an outer UploadData key.
                        ' NullValueHandling.Ignore leaves the unset WebData fields out of the
                        ' JSON.
                        Dim Uploadfile As Object = New ExpandoObject()
                        Uploadfile.UploadData = myUploadData
                        Dim JSONString As String = JsonConvert.SerializeObject(Uploadfile, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
                        Using myclient As HttpClient = GetHTTPClient()
                            Using myresponse As HttpResponseMessage = Await myclient.PostAsync($"{CustomerUrl}/FileManagement.svc/SaveStringInFile", New StringContent(JSONString, Encoding.UTF8, "application/json")).ConfigureAwait(False)
                                Dim result As RespString = Nothing
                                ' The body is parsed only on a success status. Otherwise result
                                ' stays Nothing, and the ?. check below counts that as a failed
                                ' upload.
                                If myresponse.IsSuccessStatusCode Then result = JsonConvert.DeserializeObject(Of RespString)(Await myresponse.Content.ReadAsStringAsync().ConfigureAwait(False))
                                ' Success means the server's d property reads "true" in any letter
                                ' case, so "True" also passes. Any other reply, or no reply, is
                                ' logged as an error.
                                If Not String.IsNullOrEmpty(result?.d) AndAlso result.d.ToLower = "true" Then
                                    DebugWrite(NameOf(ManageConfigFile), $"config.json erfolgreich nach {url} gesendet.")
                                Else
                                    WriteError($"ManageConfigFile: Fehler beim Senden des config.json nach {url}")
                                End If
                            End Using
                        End Using
                    Else
                        WriteError($"ManageConfigFile: config.json {ConfigFile} oder URL {url} fehlt --> kein Upload")
                    End If
                ' This branch does not check url first. An invalid or unreachable url throws into
                ' the Catch, which also skips clearcache and restart.
                Case "downloadcmd"
                    Dim cmdContent As String = ""
                    Using client As HttpClient = GetHTTPClient()
                        cmdContent = Await client.GetStringAsync(url).ConfigureAwait(False)
                    End Using
                    ' An empty download leaves any existing CMDFile as it was. A non-empty one
                    ' replaces its whole content.
                    If Not String.IsNullOrEmpty(cmdContent) Then
                        File.WriteAllText(CMDFile, cmdContent)
                        WriteError($"ManageConfigFile: Download CMD File {url} erfolgreich")
                    End If
                Case "delete"
                    ' The deletion is logged even when there was no config file to delete.
                    If File.Exists(ConfigFile) Then File.Delete(ConfigFile)
                    WriteError($"ManageConfigFile: config.json {ConfigFile} gelöscht")
            End Select
            If clearcache = "true" AndAlso Not File.Exists(Path.Combine(ExeDir, "clearcache.txt")) Then
                ' File.Create returns an open stream. Closing it at once releases the file for
                ' later readers.
                File.Create(Path.Combine(ExeDir, "clearcache.txt")).Close()
            End If
            ' Restart comes last, after all file work of this call is done.
            If restart = "true" Then Me.Restart(NameOf(ManageConfigFile), True)
        Catch ex As Exception
            ' An exception with an empty message is dropped without a log entry. Otherwise the log
            ' adds the inner exception's own inner message when there is one, else the inner
            ' message.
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
    ''' Writes the display adapters and monitors as read from the hardware into hwFile and uploads
    ''' them as hw.json; UploadConfig_Universal skips the upload without a did or in cdpo mode.
    ''' </summary>
    Public Async Function UploadConfig_hw(displaychanged As Boolean) As Task
        Try
            ' The hardware data is written to hwFile before the upload, so the local copy is
            ' refreshed even when the upload is skipped or fails. displaychanged only appears in
            ' the debug line.
            Dim hwjson As String = JsonConvert.SerializeObject(New Resolution().GetScreensAndData(), Formatting.Indented)
            File.WriteAllText(hwFile, hwjson)
            DebugWrite(NameOf(UploadConfig_hw), $"hw.json geschrieben, DisplaySettings geändert: {displaychanged}")
            ' The string sent is the same one written to disk, so the file and the upload match.
            Await UploadConfig_Universal("hw.json", hwjson)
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

#End Region

#Region "Status"

    ''' <summary>
    ''' Sends a message to the administrators through the content server. True only when the server
    ''' answers "true".
    ''' </summary>
    Public Async Function SendMessagetoAdmins(subject As String, message As String) As Task(Of Boolean)
        Try
            ' A token is fetched only when none is held. subject travels as Betreff and message as
            ' XML inside the UploadData wrapper.
            If String.IsNullOrEmpty(jwt) Then Await GetJWT()
            Dim mail As Object = New ExpandoObject()
            mail.UploadData = New WebData With {.Betreff = subject, .XML = message, .UserID = did, .Customer = Customer, .hash = jwt}
            Dim JSONString As String = JsonConvert.SerializeObject(mail, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
            Using client As HttpClient = GetHTTPClient()
                Using response As HttpResponseMessage = Await client.PostAsync($"{CustomerUrl}/FileManagement.svc/SendMessageToAdmins", New StringContent(JSONString, Encoding.UTF8, "application/json")).ConfigureAwait(False)
                    If response.IsSuccessStatusCode Then
                        Dim result As RespString = JsonConvert.DeserializeObject(Of RespString)(Await response.Content.ReadAsStringAsync().ConfigureAwait(False))
                        ' The check on d ignores letter case. Any other reply falls through to the
                        ' log line below and to the final False.
                        If Not String.IsNullOrEmpty(result?.d) AndAlso result.d.ToLower = "true" Then Return True
                    End If
                End Using
            End Using
            ' Reached after a non-success status or a reply other than "true". Exceptions skip
            ' this line and are logged in the Catch instead.
            WriteError($"SendMessagetoAdmins: Nachricht {subject} nicht bestätigt")
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        ' The unconfirmed path and the exception path both end here with False.
        Return False
    End Function

    ''' <summary>Sends the collected DCR of a failed browser process to the CD server.</summary>
    Public Async Function SendDiagnosticsToWebserver() As Task
        ' Sends whatever DCR holds at the moment of the call.
        Await SendStatus2CD(DCR)
    End Function

    ''' <summary>The alive ping of each AliveTimer tick: the page answers through vi2vp.Pong.</summary>
    Public Sub HandlePropertyChange(name As String)
        ' name is inserted as it stands between the single quotes of the JavaScript call.
        ExecuteJSinMainUI(chromeBrowser, $"HandlePropertyChange('{name}');")
    End Sub

#End Region

#Region "Buttons"

    Private Sub ExitB_Click(sender As Object, e As EventArgs) Handles ExitB.Click
        ' Close raises the form's FormClosing and FormClosed events.
        Close()
    End Sub

    Private Async Sub ClearCacheB_Click(sender As Object, e As EventArgs) Handles ClearCacheB.Click
        ' The handler is an Async Sub, so the click event does not wait for ClearCache to finish.
        ' The handler's name is passed to ClearCache as the caller label.
        Await ClearCache(NameOf(ClearCacheB_Click))
    End Sub

#End Region

End Class
