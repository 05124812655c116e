Option Strict Off

Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Windows.Forms
Imports System.Web
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32
Imports System.ComponentModel.Design

Imports System.Diagnostics

Partial Public Class VplayerF
    Inherits Form

#Region "Formen und Subs"

    ''' <summary>
    ''' Writes the reason to the error log and reports it with SendStatus2CD before starting the
    ''' restart. The report is sent while the machine is still running. As an Async Sub it cannot be
    ''' awaited, so callers never see its exceptions; they end in the Catch below.
    ''' </summary>
    Public Async Sub RestartPC() 'Restart, falls es per cosBOtschafter aufgerufen wird.
        Try
            Dim err As New DCRStatusJSON With {.cr_error = "Restart Vplayer wegen Call RestartPC von VI/VSonline/CD", .cr_errortimestamp = Date.Now.ToString}
            WriteError(err.cr_error)
            Await SendStatus2CD(err)
            ' The -r switch asks Windows for a restart and -t 0 sets a zero-second delay, so
            ' nothing after this call can be relied on to run.
            Process.Start("shutdown.exe", "-r -t 0")
        Catch ex As Exception
            ' Exceptions with an empty message are not logged. For nested exceptions, the deeper
            ' of at most two inner levels is reported.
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
    ''' Downloads the new config as text from filepath. It then keeps the current ConfigFile as
    ''' ".save", writes the download in its place and calls Restart. An empty download, a download
    ''' error or a null path is logged and sent with SendStatus2CD. When ConfigFile does not exist,
    ''' the download is dropped without writing or reporting anything.
    ''' </summary>
    Public Async Sub UpdateConfigFile(filepath As String) 'Configfile speichern, falls es per cosBOtschafter aufgerufen wird.
        Try
            If Not String.IsNullOrEmpty(filepath) Then
                Dim configupdate As String = ""
                Dim DownloadError As String = ""

                Try
                    ' The client is disposed right after the download. GetStringAsync throws on a
                    ' non-success status, and that exception is caught as a download error.
                    Using myclient As HttpClient = GetHTTPClient()
                        'Config File runterladen
                        configupdate = Await myclient.GetStringAsync(filepath).ConfigureAwait(False)
                    End Using
                    If Not String.IsNullOrEmpty(configupdate) Then
                        If File.Exists(ConfigFile) Then
                            Dim Success As Boolean = True
                            Try
                                ' File.Move without an overwrite argument throws if the target
                                ' exists, so an older ".save" is removed first.
                                If File.Exists(ConfigFile & ".save") Then File.Delete(ConfigFile & ".save")
                                File.Move(ConfigFile, ConfigFile & ".save")
                                File.WriteAllText(ConfigFile, configupdate)
                                ' Restart is called inside the same Try as the file steps, so an
                                ' exception thrown by Restart also triggers the rollback below.
                                Restart("UpdateConfigFile erfolgreich", True)
                            Catch ex As Exception
                                ' The rollback needs both files to exist. It deletes the newly
                                ' written ConfigFile and moves ".save" back. If the failure
                                ' happened before the move, ".save" is absent and ConfigFile was
                                ' never touched.
                                If File.Exists(ConfigFile & ".save") Then
                                    If File.Exists(ConfigFile) Then
                                        File.Delete(ConfigFile)
                                        File.Move(ConfigFile & ".save", ConfigFile)
                                    End If
                                End If
                                Success = False
                            End Try
                            If Success = False Then
                                Dim err As New DCRStatusJSON With {.cr_error = $"UpdateConfigFile: Fehler beim Lesen des bestehenden Config Files oder beim Schreiben des Neuen --> Vorgang abgebrochen",
                                                               .cr_errortimestamp = Date.Now.ToString}
                                WriteError(err.cr_error)
                                Await SendStatus2CD(err)
                            End If
                        End If
                    Else
                        Dim err As New DCRStatusJSON With {.cr_error = $"UpdateConfigFile: Die Datei {filepath} ist leer --> Vorgang abgebrochen",
                                                         .cr_errortimestamp = Date.Now.ToString}
                        WriteError(err.cr_error)
                        Await SendStatus2CD(err)
                    End If
                Catch exDownload As Exception
                    ' Only the message is kept and reported after the Try. An exception whose
                    ' message is empty leaves DownloadError empty and is therefore not reported.
                    DownloadError = exDownload.Message
                End Try
                If Not String.IsNullOrEmpty(DownloadError) Then
                    Dim err As New DCRStatusJSON With {.cr_error = $"UpdateConfigFile: Fehler beim Download von {filepath}. Fehlermeldung: {DownloadError} --> Vorgang abgebrochen",
                                                  .cr_errortimestamp = Date.Now.ToString}
                    WriteError(err.cr_error)
                    Await SendStatus2CD(err)
                End If
            Else
                Dim err As New DCRStatusJSON With {.cr_error = "UpdateConfigFile: Der Pfad zum Config File ist null oder leer --> Vorgang abgebrochen",
                                                 .cr_errortimestamp = Date.Now.ToString}
                WriteError(err.cr_error)
                Await SendStatus2CD(err)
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
    ''' Sends the local ConfigFile as text to the customer service endpoint SaveStringInFile. Only
    ''' the directory part of the filepath URL is used as the target folder, and the file name is
    ''' always config.json. The device id, Customer and the jwt token travel with the content. A
    ''' missing file, an empty path and an invalid URL are each logged and sent with SendStatus2CD.
    ''' </summary>
    Public Async Sub UploadConfigFile(filepath As String) 'Configfile raufladen, falls es per cosBOtschafter aufgerufen wird.
        Try
            ' The Using block disposes this first client. The client created again for the POST is
            ' disposed explicitly after the response is read.
            Dim myclient As HttpClient = GetHTTPClient()
            Dim myresponse As New HttpResponseMessage()
            Using myclient
                If File.Exists(ConfigFile) Then
                    If Not String.IsNullOrEmpty(filepath) Then
                        Dim uriofrssstation As Uri = Nothing
                        If Uri.TryCreate(filepath, UriKind.Absolute, uriofrssstation) Then
                            ' The token is fetched only when jwt is empty, so a value set by an
                            ' earlier call is reused.
                            If String.IsNullOrEmpty(jwt) Then Await GetJWT()
                            Dim myUploadData As New WebData With {
                                .RSSFeedPath = Path.GetDirectoryName(uriofrssstation.AbsolutePath),
                                .RSSFeedName = "config.json",
                                .XML = File.ReadAllText(ConfigFile, System.Text.Encoding.UTF8),
                                .UserID = did,
                                .Customer = Customer,
                                .hash = jwt
                            }
                            Dim UploadJson As New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore, .Formatting = Newtonsoft.Json.Formatting.None}
                            ' With Option Strict Off, assigning UploadData creates that property
                            ' on the ExpandoObject at run time. The JSON is then
                            ' {"UploadData":{...}}, and the null settings omit null fields.
                            Dim Uploadfile As Object = New System.Dynamic.ExpandoObject()
                            Uploadfile.UploadData = myUploadData
                            Dim JSONString As String = Newtonsoft.Json.JsonConvert.SerializeObject(Uploadfile, UploadJson)
                            myclient = GetHTTPClient()
                            myresponse = Await myclient.PostAsync($"{CustomerUrl}/FileManagement.svc/SaveStringInFile",
                                                              New StringContent(JSONString, System.Text.Encoding.UTF8, "application/json")).ConfigureAwait(False)
                            If myresponse.IsSuccessStatusCode Then
                                Dim myresponsedata As String = Await myresponse.Content.ReadAsStringAsync().ConfigureAwait(False)
                                ' The length passed to Substring is taken from the string before
                                ' Replace. The first five and the last character are dropped, then
                                ' quotes are trimmed. Example: {"d":true} has length 10, and
                                ' Substring(5, 4) gives "true". A response shorter than six
                                ' characters throws, and the outer Catch logs it.
                                myresponsedata = myresponsedata.Replace("\/", "/").Substring(5, myresponsedata.Length - 6).Trim(""""c)
                                ' Only the text true, in any letter case, counts as success. Any
                                ' other body is logged as a send failure, just like a non-success
                                ' status.
                                If myresponsedata.ToLower = "true" Then
                                    DebugWrite(NameOf(UploadConfigFile), "Config.json erfolgreich gesendet.")
                                Else
                                    DebugWrite(NameOf(UploadConfigFile), "Fehler beim Senden des Config.json")
                                End If
                            Else
                                DebugWrite(NameOf(UploadConfigFile), "Fehler beim Senden des Config.json")
                            End If
                            myresponse.Dispose()
                            myclient.Dispose()
                        Else
                            ' TryCreate with UriKind.Absolute rejects relative paths, so a value
                            ' such as "folder/config.json" ends here.
                            Dim err As New DCRStatusJSON With {.cr_error = $"UploadConfigFile: {filepath} ist keine gültig URI --> Vorgang abgebrochen",
                                                   .cr_errortimestamp = Date.Now.ToString}
                            WriteError(err.cr_error)
                            Await SendStatus2CD(err)
                        End If
                    Else
                        Dim err As New DCRStatusJSON With {.cr_error = "UploadConfigFile: Der Upload Pfad ist null oder leer --> Vorgang abgebrochen",
                                                   .cr_errortimestamp = Date.Now.ToString}
                        WriteError(err.cr_error)
                        Await SendStatus2CD(err)
                    End If
                Else
                    Dim err As New DCRStatusJSON With {.cr_error = "UploadConfigFile: Das Config Files existiert nicht --> Vorgang abgebrochen",
                                                   .cr_errortimestamp = Date.Now.ToString}
                    WriteError(err.cr_error)
                    Await SendStatus2CD(err)
                End If
            End Using
        Catch ex As Exception
            ' Uses the same logging rule as the other handlers: empty messages are skipped, and at
            ' most two inner levels are inspected.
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
