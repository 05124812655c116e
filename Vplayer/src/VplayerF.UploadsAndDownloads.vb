' Sends data from the player to the customer server over HTTP and fetches files from it, as part
' of the VplayerF form. UploadConfig_Universal and SendBase64 each wrap their payload in an object
' under the key UploadData, serialize it with Newtonsoft.Json, POST it to a service path under
' CustomerUrl and log whether the reply reports true. Both read the shared jwt field, awaiting
' GetJWT first when it is empty, and also send the did and Customer values. DownloadFileAsync
' streams a GET response into a local file and returns whether that worked. Each method disposes
' its HTTP client and response in a Finally block and passes exception text to WriteError.
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.NetworkInformation.NetworkInterface
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Imports System.Windows
Imports System.Windows.Forms.VisualStyles
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.IO
Imports System.IO.Ports
Imports System.Security.Principal
Imports System.Text
Imports System.Windows.Forms.ListView
Imports System.Threading.Thread
Imports System.ComponentModel.Design
Imports System.Management
Imports Newtonsoft.Json.Linq
Imports pellaVik
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms.ComponentModel.Com2Interop

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Uploads a text content under the given filename into the device folder devices/vp/{did} on
    ''' the server. Errors are only logged and never rethrown to the caller.
    ''' </summary>
    Private Async Function UploadConfig_Universal(filename As String, content As String) As Task

        Try
            ' The comparison is case-insensitive because of ToLower. When the load URL has this
            ' prefix, or no device id is set, nothing is sent and no status is reported.
            If Player.loadurl.ToLower.StartsWith("https://cdpo") OrElse String.IsNullOrEmpty(Me.did) Then Exit Function

            Dim client = GetHTTPClient()
            Dim response As New HttpResponseMessage

            Dim status As Boolean = False

            Try
                ' The token is fetched only when jwt is empty, so an existing token is reused
                ' without being checked.
                If String.IsNullOrEmpty(jwt) Then Await GetJWT()

                Dim filedata As New WebData
                filedata.RSSFeedPath = $"devices/vp/{Me.did}"
                filedata.RSSFeedName = filename ' Xml Datei
                filedata.XML = content
                filedata.UserID = did
                filedata.Customer = Customer
                filedata.hash = jwt

                ' NullValueHandling.Include writes unset WebData properties as explicit nulls, and
                ' the output is indented.
                Dim jsonSettings = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Include, .Formatting = Formatting.Indented}
                Dim eo As Object = New System.Dynamic.ExpandoObject()
                ' Wrapping filedata in an ExpandoObject makes the JSON body {"UploadData": {...}},
                ' with the WebData fields nested under that key.
                eo.UploadData = filedata

                Dim ConfigurationData As String = JsonConvert.SerializeObject(eo, jsonSettings)

                Dim result As RespString
                ' ConfigureAwait(False) lets the code after each await run on a thread-pool thread
                ' instead of the form's UI thread. The logging calls that follow therefore may not
                ' run on the UI thread.
                Dim webTask2 As ConfiguredTaskAwaitable(Of HttpResponseMessage) = client.PostAsync($"{CustomerUrl}/FileManagement.svc/SaveStringInFile", New StringContent(ConfigurationData, System.Text.Encoding.UTF8, "application/json")).ConfigureAwait(False)

                response = Await webTask2
                If response.IsSuccessStatusCode Then

                    Dim stringvalue As String
                    Dim webTask1 As ConfiguredTaskAwaitable(Of String) = response.Content.ReadAsStringAsync().ConfigureAwait(False)

                    stringvalue = Await webTask1

                    result = JsonConvert.DeserializeObject(Of RespString)(stringvalue)
                    ' The null-conditional result?.d covers a body that deserializes to Nothing.
                    ' Only a d value equal to "true", ignoring case, counts as success.
                    If Not String.IsNullOrEmpty(result?.d) AndAlso result.d.ToLower = "true" Then
                        DebugWrite($"Upload {filename}", "erfolgreich gesendet.")
                    Else
                        DebugWrite($"Upload {filename}", "Fehler beim Senden")
                    End If
                Else
                    DebugWrite($"Upload {filename}", "Fehler beim Senden")
                    Exit Try

                End If

            Catch ex2 As Exception
                ' Only an exception sets this flag. A non-success HTTP status or a reply other
                ' than true is logged but does not trigger the status report below.
                status = True
                Dim sMsg As String
                If Not String.IsNullOrEmpty(ex2.Message) Then
                    If ex2.InnerException IsNot Nothing Then
                        ' When there are two levels of nested exception, the innermost message is
                        ' logged, because it usually holds the network or socket cause.
                        sMsg = $"{GetCaller}: Fehlermeldung: {ex2.Message}, InnerException: {If(ex2.InnerException.InnerException IsNot Nothing, ex2.InnerException.InnerException.Message, ex2.InnerException.Message)}"
                    Else
                        sMsg = $"{GetCaller}: Fehlermeldung: {ex2.Message}"
                    End If
                    WriteError(sMsg)
                End If
            Finally
                If client IsNot Nothing Then client.Dispose()
                If response IsNot Nothing Then response.Dispose()
            End Try

            ' This runs after the Finally block, so the client and response are already disposed
            ' before the status message is sent.
            If status Then
                ' Status2CD
                Dim cdstatus As New DCRStatusJSON
                cdstatus.cr_error = $"Upload {filename} Error"

                ' Date.Now.ToString formats the timestamp with the current culture, so its text
                ' varies by machine locale.
                cdstatus.cr_errortimestamp = Date.Now.ToString

                Await SendStatus2CD(cdstatus)


            End If

        Catch ex As Exception
            Dim sMsg As String
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    sMsg = $"{GetCaller}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}"
                Else
                    sMsg = $"{GetCaller}: Fehlermeldung: {ex.Message}"
                End If
                WriteError(sMsg)
            End If
        End Try


    End Function

    ''' <summary>
    ''' Posts a base64 string as a screenshot to the SaveBase64ToJPG service and logs the outcome.
    ''' </summary>
    Public Async Function SendBase64(base64string As String) As Task

        ' This call and GetHTTPClient sit outside the Try, so any exception they raise goes to the
        ' caller instead of WriteError.
        If String.IsNullOrEmpty(jwt) Then Await GetJWT()

        Dim filedata As Object = New System.Dynamic.ExpandoObject()
        Dim eo As Object = New System.Dynamic.ExpandoObject()

        Dim Client As HttpClient = GetHTTPClient()
        Dim response As New HttpResponseMessage

        Try
            ' NullValueHandling.Ignore leaves out null members, and Formatting.None produces a
            ' compact body, for example
            ' {"UploadData":{"XML":...,"Vorname":...,"Customer":...,"hash":...}}.
            Dim jsonSettings = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .Formatting = Formatting.None}

            filedata.XML = base64string
            filedata.Vorname = Me.did
            filedata.Customer = Me.Customer
            filedata.hash = jwt

            eo.UploadData = filedata
            Dim CommandData As String = JsonConvert.SerializeObject(eo, jsonSettings)

            Dim webTask2 As ConfiguredTaskAwaitable(Of HttpResponseMessage) = Client.PostAsync($"{CustomerUrl}/FileManagement2.svc/SaveBase64ToJPG", New StringContent(CommandData, System.Text.Encoding.UTF8, "application/json")).ConfigureAwait(False)
            response = Await webTask2
            If response.IsSuccessStatusCode Then
                Dim stringvalue As String
                Dim webTask1 As ConfiguredTaskAwaitable(Of String) = response.Content.ReadAsStringAsync().ConfigureAwait(False)
                stringvalue = Await webTask1
                Dim d = stringvalue
                ' This strips a wrapper of five leading characters and one trailing character,
                ' then any quotes. For example, {"d":"true"} has length 12, so Substring(5, 6)
                ' gives "true" with its quotes, and Trim removes them to leave true. A body
                ' shorter than six characters makes Substring throw, and the Catch below logs
                ' that.
                d = d.Replace("\/", "/").Substring(5, d.Length - 6).Trim(""""c)
                If d.ToLower = "true" Then
                    DebugWrite("SendBase64", "Screenshot erfolgreich gesendet.")
                Else
                    DebugWrite("SendBase64", "Fehler! Fehler beim Senden des Base64 Screenshot")
                End If
            Else
                DebugWrite("SendBase64", "Fehler! Fehler beim Senden des Base64 Screenshot")
                Exit Try
            End If
        Catch ex2 As Exception
            Dim sMsg As String
            If Not String.IsNullOrEmpty(ex2.Message) Then
                If ex2.InnerException IsNot Nothing Then
                    sMsg = $"{GetCaller}: Fehlermeldung: {ex2.Message}, InnerException: {If(ex2.InnerException.InnerException IsNot Nothing, ex2.InnerException.InnerException.Message, ex2.InnerException.Message)}"
                Else
                    sMsg = $"{GetCaller}: Fehlermeldung: {ex2.Message}"
                End If
                WriteError(sMsg)
            End If
        Finally
            filedata = Nothing
            eo = Nothing
            ' base64string is passed ByVal, so setting it to Nothing clears only this method's
            ' local reference and not the caller's variable.
            base64string = Nothing
            If Client IsNot Nothing Then Client.Dispose()
            If response IsNot Nothing Then response.Dispose()
        End Try

    End Function

    'Anfang Sorte_CD
    Private Async Function DownloadFileAsync(Source As String, Target As String) As Task(Of Boolean)
        Dim _Status As Boolean = False

        Dim client = GetHTTPClient()
        ' The timeout is raised to 300 seconds for this client so that large files can finish
        ' downloading.
        If client IsNot Nothing Then client.Timeout = TimeSpan.FromSeconds(300)
        Dim response As New HttpResponseMessage

        Try

            ' Any old target is deleted before the request, so a failed download leaves no stale
            ' file at that path.
            If File.Exists(Target) Then File.Delete(Target)

            Dim webTask As ConfiguredTaskAwaitable(Of HttpResponseMessage) = client.GetAsync(Source).ConfigureAwait(False)
            response = Await webTask
            If response.IsSuccessStatusCode Then
                ' The target folder is created only after a successful status, so failed requests
                ' create no empty directories.
                If Not Directory.Exists(Path.GetDirectoryName(Target)) Then Directory.CreateDirectory(Path.GetDirectoryName(Target))
                ' The body is read as a stream and copied directly into the file instead of being
                ' loaded into memory first. File.Create overwrites any file present at that point.
                Using source2 = Await response.Content.ReadAsStreamAsync
                    Using outputfile = File.Create(Target)
                        Await source2.CopyToAsync(outputfile)
                    End Using
                End Using
                _Status = True
            Else
                WriteError($"DownloadFileAsync: Fehler beim Download von {Source}. Fehlermeldung: {response.ReasonPhrase}")
            End If

        Catch ex2 As Exception
            Dim sMsg As String
            If Not String.IsNullOrEmpty(ex2.Message) Then
                If ex2.InnerException IsNot Nothing Then
                    sMsg = $"{GetCaller}: Fehlermeldung: {ex2.Message}, InnerException: {If(ex2.InnerException.InnerException IsNot Nothing, ex2.InnerException.InnerException.Message, ex2.InnerException.Message)}"
                Else
                    sMsg = $"{GetCaller}: Fehlermeldung: {ex2.Message}"
                End If
                WriteError(sMsg)
            End If
        Finally
            If client IsNot Nothing Then client.Dispose()
            If response IsNot Nothing Then response.Dispose()
        End Try

        Return _Status

    End Function
    'Ende Sorte_CD
End Class
