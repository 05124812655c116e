' Reports device status to two HTTP services: crash and reload details go to the CD server as a
' GET with the JSON in the query string, and general device status goes to the customer server as
' a POST with a JSON body. Both methods share the form's jwt, did and Customer values, fetch a JWT
' first when none is held, and serialize their argument with null properties left out. Each reads
' the reply by cutting off a fixed wrapper and comparing the rest with an expected word. Errors
' raised inside the request are logged and not rethrown.
Imports System.Data.SqlClient
Imports System.Drawing.Text
Imports System.IO.Ports
Imports System.Management
Imports System.Management.Instrumentation
Imports System.Net.Http.Headers
Imports System.Net.NetworkInformation
Imports System.Runtime.ConstrainedExecution
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports System.Threading.Thread
Imports System.Security.AccessControl
Imports System.Net.Mime.MediaTypeNames
Imports System.Media
Imports System.IO.Compression
Imports System.Text.Json.Serialization.Metadata
Imports System.Diagnostics.Eventing.Reader
Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits Form

#Region "Methods"

    ''' <summary>
    ''' Sends crash and reload details to the CD server. The four cr_ fields of the sent object (DCR
    ''' or another status) are cleared only after the server answers "true", so a failed send leaves
    ''' them in place for the next call, and DCR keeps details that another status did not carry.
    ''' </summary>
    Public Async Function SendStatus2CD(data As DCRStatusJSON) As Task
        Using Client = GetHTTPClient()
            Dim Response As System.Net.Http.HttpResponseMessage = Nothing
                Try
                    ' The ToLower comparison makes this prefix check case-insensitive; matching
                    ' players send nothing and keep their cr_ values.
                    If Player.loadurl.ToLower.StartsWith("https://cdpo") Then Exit Function
                    ' Without a device id nothing is sent, so the cr_ fields are kept for a later
                    ' call.
                    If String.IsNullOrEmpty(did) Then Exit Function
                    Dim uriResult As Uri = Nothing
                    ' Only the check result matters here; the request URL is rebuilt from CDUrl
                    ' below.
                    Dim validuri As Boolean = Uri.TryCreate(CDUrl, UriKind.Absolute, uriResult)
                    If validuri = False Then Exit Function
                    ' Ignore drops properties that are Nothing. The cr_ fields are later cleared
                    ' to "" rather than Nothing, so later sends still carry them as empty strings.
                    Dim jsonsettings As New JsonSerializerSettings With {
                        .NullValueHandling = NullValueHandling.Ignore,
                        .Formatting = Formatting.None
                    }
                    Dim json As String = JsonConvert.SerializeObject(data, jsonsettings)
                    ' The token is fetched once and reused while jwt stays non-empty. It is sent
                    ' as the hash parameter.
                    If String.IsNullOrEmpty(jwt) Then Await GetJWT()
                    Dim b As New UriBuilder(String.Format("{0}/CDManagement.svc/AddCrashReloadStatus", CDUrl))
                    ' Only the status JSON goes through EscapeDataString; customer name, device id
                    ' and token are placed into the query as they are.
                    b.Query = String.Format("customername={0}&deviceid={1}&statusjson={2}&hash={3}", Customer, did, Uri.EscapeDataString(json), jwt)
                    Dim url As String = b.ToString
                    Response = Await Client.GetAsync(url)
                    If Response.IsSuccessStatusCode Then
                        ' ConfigureAwait(False) lets the rest of the method, including clearing
                        ' the fields of data, continue on a thread-pool thread instead of the UI
                        ' thread.
                        Dim returnValue As String = Await Response.Content.ReadAsStringAsync.ConfigureAwait(False)
                        ' Drops the first five characters and the last one, then the quotes. For
                        ' example, the 12-character reply {"d":"true"} gives Substring(5, 6) =
                        ' "true", and trimming leaves true. A reply shorter than six characters
                        ' throws and ends in the Catch.
                        returnValue = returnValue.Replace("\/", "/").Substring(5, returnValue.Length - 6).Trim(ChrW(34))
                        If returnValue.ToLower = "true" Then
                            DebugWrite("SendStatus2CD", String.Format("Device CR Status erfolgreich gesendet. cr_error: {0}, cr_errortimestamp: {1}, cr_reloadtimestamp: {2}, cr_started: {3}", data.cr_error, data.cr_errortimestamp, data.cr_reloadtimestamp, data.cr_started))
                            With data
                                .cr_error = ""
                                .cr_errortimestamp = ""
                                .cr_reloadtimestamp = ""
                                .cr_started = ""
                            End With
                        Else
                            DebugWrite("SendStatus2CD", "Fehler beim Senden des DCR Status")
                        End If
                    Else
                        DebugWrite("SendStatus2CD", "Fehler beim Senden des DCR Status")
                    End If
                Catch ex As Exception
                    ' An exception with an empty message is not logged at all. For nested
                    ' exceptions, the innermost of up to two levels supplies the second message.
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("SendStatus2CD")))
                        Else
                            WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("SendStatus2CD")))
                        End If
                    End If
                End Try
        End Using
    End Function

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it or see its errors. It returns at the
    ''' first Await while the request runs on.
    ''' </summary>
    Public Async Sub AddDeviceSatus(data As DStatusJSON)
        Dim uriResult As Uri = Nothing
        Dim validuri As Boolean = Uri.TryCreate(CustomerUrl, UriKind.Absolute, uriResult)
        If validuri = False Then Exit Sub
        Using Client = GetHTTPClient()
            Dim Response As System.Net.Http.HttpResponseMessage = Nothing
                Try
                    Dim jsonsettings As New JsonSerializerSettings With {
                        .NullValueHandling = NullValueHandling.Ignore,
                        .Formatting = Formatting.None
                    }

                    If String.IsNullOrEmpty(jwt) Then Await GetJWT()

                    Dim json = JsonConvert.SerializeObject(data, jsonsettings)

                    ' The ExpandoObject is filled through late binding. Because statusjson holds
                    ' an already serialized string, the status appears as an escaped JSON string
                    ' inside the outer body.
                    Dim body As Object = New System.Dynamic.ExpandoObject()
                    body.customername = Customer
                    body.deviceid = did
                    body.statusjson = json
                    body.hash = jwt
                    Dim c As String = JsonConvert.SerializeObject(body, jsonsettings)

                    ' After ConfigureAwait(False) the remaining steps, including DebugWrite, may
                    ' run off the UI thread.
                    Response = Await Client.PostAsync(String.Format("{0}/FileManagement.svc/AddDeviceStatus", CustomerUrl), New System.Net.Http.StringContent(c, System.Text.Encoding.UTF8, "application/json")).ConfigureAwait(False)
                    If Response.IsSuccessStatusCode Then
                        Dim returnValue As String = Await Response.Content.ReadAsStringAsync.ConfigureAwait(False)
                        returnValue = returnValue.Replace("\/", "/").Substring(5, returnValue.Length - 6).Trim(ChrW(34))
                        ' This service signals success with "pong", not "true". The reply is
                        ' unwrapped the same way as in SendStatus2CD.
                        If returnValue.ToLower = "pong" Then
                            ' The value logged as the version is data.logmessage.
                            DebugWrite("AddDeviceSatus", String.Format("VI Version und Status erfolgreich gesendet. Version: {0}", data.logmessage))
                        Else
                            DebugWrite("AddDeviceSatus", "Fehler beim Senden der VI Version")
                        End If
                    Else
                        DebugWrite("AddDeviceSatus", "Fehler beim Senden der VI Version")
                    End If
                Catch ex As Exception
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("AddDeviceSatus")))
                        Else
                            WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("AddDeviceSatus")))
                        End If
                    End If
                End Try
        End Using
    End Sub

#End Region

End Class
