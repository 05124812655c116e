' Sends player data over HTTP to the control panel server named by Player.ActionServer, resolving
' its host through GetIP4DNSName. GetHuthArts4VI posts a JSON body with device id, value, customer
' and JWT to CPDManagement/GetHuthArts and passes the returned string to SetVeltatroArtsInVI.
' SetVIWSStatusinCP reports a status string to CPDManagement/SetVIWSStatus with a GET request.
' Both methods create a new HttpClient for each call and log failures through WriteError instead
' of rethrowing. GetHuthArts4VI relies on the shared jwt field and first fetches it with GetJWT
' when it is empty.
Imports System.Drawing.Printing
Imports System.Dynamic
Imports System.Management
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Xml.Serialization
Imports pellaVik
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    '*************************************************************************************************************
    '                     Hier folgt der von cosCP verwendete Code
    '*************************************************************************************************************

    Public Async Function GetHuthArts4VI(ByVal parameter As String) As Task(Of String)

        ' This stays "start" when the call finishes without an exception, even if the server
        ' answers with an error status. On any exception it becomes the exception message, which
        ' lets callers tell the two outcomes apart.
        Dim token As String = "start"

        Using client = New HttpClient()
            Dim response As New HttpResponseMessage
                Dim para() As String
                Dim newparameter As String
                Dim DeviceId As String

                Try
                    ' The parameter is expected in the form "deviceid|value", so "D1|abc" gives
                    ' DeviceId "D1" and newparameter "abc", and any parts after the second are
                    ' ignored. A parameter without "|" or a null parameter throws here, and the
                    ' catch returns the message.
                    para = parameter.Split("|")
                    DeviceId = para(0)
                    newparameter = para(1)

                    Dim settings = New JsonSerializerSettings() With {
                        .Formatting = Formatting.None,
                        .NullValueHandling = NullValueHandling.Ignore
                    }


                    'Fehler mit der Authentifizierung
                    If String.IsNullOrEmpty(jwt) Then
                        ' This is awaited before the body is built so that the hash member carries
                        ' a token.
                        Await GetJWT()
                    End If

                    ' A late-bound ExpandoObject is used so the property names set below become
                    ' the JSON keys exactly as written.
                    Dim sendpara As Object = New ExpandoObject()
                    sendpara.hutharts = newparameter
                    sendpara.deviceid = DeviceId
                    sendpara.Customer = Customer
                    sendpara.hash = jwt

                    Dim sendparameter = JsonConvert.SerializeObject(sendpara, settings)

                    'wann endet das warten?
                    client.Timeout = TimeSpan.FromSeconds(10)

                    Dim requestUri As New Uri($"http://{GetIP4DNSName(Player.ActionServer)}/CPDManagement/GetHuthArts")

                    Dim content As StringContent = New StringContent(sendparameter, Encoding.UTF8, "application/json")

                    ' A reply slower than the 10-second timeout cancels the request, and the catch
                    ' returns the resulting message. Because of ConfigureAwait(False), the code
                    ' after this await may run on a thread-pool thread, so SetVeltatroArtsInVI is
                    ' not guaranteed to run on the UI thread.
                    response = Await client.PostAsync(requestUri, content).ConfigureAwait(False)
                    If response.IsSuccessStatusCode Then
                        Dim ret As String
                        ret = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                        ' The reply wraps its payload in the d member, and escaped slashes "\/"
                        ' are turned back into "/" before use. A non-success status skips this
                        ' step without logging anything.
                        Dim val As String = JsonConvert.DeserializeObject(Of RespString)(ret).d.Replace("\/", "/")
                        SetVeltatroArtsInVI(val, "true")
                    End If
                Catch ex As Exception
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            ' This logs the outer message together with the innermost of up to two
                            ' nested inner exceptions.
                            WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                        Else
                            WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                        End If
                    End If
                    token = ex.Message
                End Try

        End Using

        Return token
    End Function
    Public Async Function SetVIWSStatusinCP(ByVal status As String) As Task
        Using client As New HttpClient()
            Dim response As New HttpResponseMessage
                Try

                    ' Nothing is sent unless the WCF service flag is set and an action server is
                    ' configured. Only an empty status is logged; when either of the other two
                    ' conditions fails, the method returns silently.
                    If Player.StartWCFService Then
                        If Not String.IsNullOrEmpty(Player.ActionServer) Then
                            If Not String.IsNullOrEmpty(status) Then
                                client.DefaultRequestHeaders.Accept.Clear()
                                client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))

                                Dim builder = New UriBuilder($"http://{GetIP4DNSName(Player.ActionServer)}/CPDManagement/SetVIWSStatus")
                                ' The playerid value comes from the shared PlayerID field, and
                                ' status is placed into the query as given.
                                builder.Query = $"playerid={PlayerID}&status={status}"
                                Dim uriString As String = builder.ToString()

                                ' A non-success status is only logged, and transport failures end
                                ' up in the catch, so callers never see an exception.
                                response = Await client.GetAsync(uriString).ConfigureAwait(False)
                                If response.IsSuccessStatusCode Then
                                    DebugWrite("SetVIWSStatusinCP", "WS Status erfolgreich dem CP übergeben")
                                Else
                                    WriteError("SetVIWSStatusinCP: Fehler beim Übertragen des WSStatus an den CP")
                                End If
                            Else
                                WriteError($"SetVIWSStatusinCP: Der Status ist null oder leer")
                            End If
                        End If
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
        End Using
    End Function

End Class
