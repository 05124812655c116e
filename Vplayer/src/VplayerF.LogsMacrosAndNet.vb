' These members of the VplayerF form handle maintenance and connectivity. One deletes log files
' from folders chosen by a code string and reports the action. One returns a macro's text from a
' cached list and reloads the whole list from a remote JSON endpoint when the name is missing. One
' checks network availability and whether a URL answers. They share form state: ExeDir, PlayerName
' and UpdateDir for folder locations, MacroList as the macro cache, and jwt and CustomerUrl for
' the remote call. Each method catches its own exceptions and logs them, so failures never reach
' the caller.
Imports System.Dynamic
Imports System.Reflection.Emit
Imports System.Text.Json.Serialization
Imports System.Text
Imports pellaVik
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Json
Imports System.Web
Imports System.IO
Imports System.IO.Ports
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Diagnostics.Eventing
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Drawing.Drawing2D
Imports System.Net.Security
Imports System.Net.Http


Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The parameter picks which folders to empty. "1" empties cefLog, Error and UpdateDir. "2"
    ''' empties ItemReport only. "3" empties all four. Any other non-empty value matches no Case, so
    ''' nothing is deleted and cr_error keeps DCRStatusJSON's default, but a timestamped status is
    ''' still logged and sent.
    ''' </summary>
    Public Async Function ClearLogFiles(parameter As String) As Task
        Try

            ' A null or empty code returns before any status is written or sent.
            If String.IsNullOrEmpty(parameter) Then
                Return
            End If

            ' The log folders sit beside the executable's folder, not inside it. For example,
            ' ExeDir C:\App\bin gives C:\App\<PlayerName>\Error. If ExeDir is a drive root, Parent
            ' is Nothing, and the outer Catch ends the call with nothing deleted or sent.
            Dim dir As DirectoryInfo = New DirectoryInfo(ExeDir)
            Dim error_dir As String = Path.Combine(dir.Parent.FullName, PlayerName, "Error")
            Dim cefLog_dir As String = Path.Combine(dir.Parent.FullName, PlayerName, "cefLog")
            Dim ItemReport_dir As String = Path.Combine(dir.Parent.FullName, PlayerName, "ItemReport")
            Dim dcrStatus As DCRStatusJSON = New DCRStatusJSON()

            Select Case parameter
                Case "1"

                    Dim filesCef As String()

                    ' Each folder has its own Try block. A missing folder throws from GetFiles and
                    ' a locked file throws from File.Delete. Either one stops only that folder's
                    ' loop, leaving its later files in place, while the next folders are still
                    ' processed. Only top-level files are removed; subfolders are left alone.
                    Try
                        filesCef = Directory.GetFiles(cefLog_dir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesCef
                            File.Delete(i)
                        Next
                    Catch ex As Exception
                    End Try

                    Dim filesError As String()

                    Try
                        filesError = Directory.GetFiles(error_dir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesError
                            File.Delete(i)
                        Next
                    Catch ex As Exception
                    End Try

                    Dim filesUpdate As String()

                    Try
                        ' UpdateDir is used as a full path on its own, not built from the parent
                        ' folder like the other three.
                        filesUpdate = Directory.GetFiles(UpdateDir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesUpdate
                            File.Delete(i)
                        Next
                    Catch ex As Exception
                    End Try

                    dcrStatus.cr_error = "UpdateError, CEFLog und ErrorLog Files gelöscht"

                Case "2"

                    Dim filesCefLog As String()

                    Try
                        filesCefLog = Directory.GetFiles(ItemReport_dir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesCefLog
                            File.Delete(i)
                        Next
                    Catch ex As Exception
                    End Try

                    dcrStatus.cr_error = "ItemReport Files gelöscht"

                Case "3"

                    Dim filesCef As String()

                    Try
                        filesCef = Directory.GetFiles(cefLog_dir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesCef
                            File.Delete(i)
                        Next
                    Catch ex As Exception
                    End Try

                    Dim filesError As String()

                    Try
                        filesError = Directory.GetFiles(error_dir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesError
                            File.Delete(i)
                        Next
                    Catch ex As Exception

                    End Try

                    Dim filesItem As String()

                    Try
                        filesItem = Directory.GetFiles(ItemReport_dir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesItem
                            File.Delete(i)
                        Next
                    Catch ex As Exception
                    End Try

                    Dim filesUpdate As String()

                    Try
                        filesUpdate = Directory.GetFiles(UpdateDir, "*.*", SearchOption.TopDirectoryOnly)
                        For Each i As String In filesUpdate
                            File.Delete(i)
                        Next
                    Catch ex As Exception
                    End Try

                    dcrStatus.cr_error = "UpdateError, CEFLog, ErrorLog und ItemReport Files gelöscht"
            End Select

            ' The timestamp uses the current culture's default date format, so its text differs
            ' between machines.
            dcrStatus.cr_errortimestamp = Date.Now.ToString
            WriteError(dcrStatus.cr_error)
            Await SendStatus2CD(dcrStatus)

        Catch ex As Exception
            ' The logged message uses the innermost available inner exception, up to two levels
            ' deep, together with the caller name. The other two methods log the same way.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("ClearLogFiles")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("ClearLogFiles")))
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' The cached MacroList is searched by its "name" property first. The list is reloaded from the
    ''' server only when it is empty or has no match. The method returns the entry's "macrotext", or
    ''' "" when the macro is not found or any step throws.
    ''' </summary>
    Public Async Function GetMacroString(macroname As String) As Task(Of String)

        Dim macrostring As String = ""
        Try
            Dim keyName As String = "name"
            Dim res As Boolean = False
            Dim token As JObject = Nothing

            If MacroList.Count = 0 Then
                res = True
            Else
                token = MacroList.Find(Function(name) name(keyName) = macroname)
                If token Is Nothing Then
                    res = True
                End If
            End If

            If res Then

                ' A new HTTP client is made only on a cache miss. Its request failures are logged
                ' here, so the second lookup below still runs against whatever list is present.
                Using client As HttpClient = GetHTTPClient()

                    Try
                        ' A JWT is fetched only when none is held yet. It then travels in the
                        ' request body's hash field, not in a header.
                        If String.IsNullOrEmpty(jwt) Then
                            Await GetJWT()
                        End If

                        Dim requestData As WebData = New WebData()

                        requestData.Betreff = "getall"
                        requestData.RSSFeedPath = "InfoData/cospmacros"
                        requestData.RSSFeedName = "cospmacros.json"
                        requestData.hash = jwt
                        Dim DMCsettings As New Newtonsoft.Json.JsonSerializerSettings With {
                           .NullValueHandling = NullValueHandling.Ignore,
                           .Formatting = Formatting.None
                       }

                        ' The ExpandoObject puts the request under an "UploadData" key, giving a
                        ' body such as {"UploadData":{"Betreff":"getall",...}}.
                        ' NullValueHandling.Ignore leaves out unset WebData fields.
                        Dim data As Object = New ExpandoObject()
                        data.UploadData = requestData
                        Dim jsonString = JsonConvert.SerializeObject(data, DMCsettings)
                        ' Sende die POST-Anfrage und warte auf die Antwort
                        Dim responseMessage As HttpResponseMessage = Await client.PostAsync($"{CustomerUrl}/FileManagement2.svc/ManageJSON", New StringContent(jsonString, Encoding.UTF8, "application/json")).ConfigureAwait(False)

                        If responseMessage.IsSuccessStatusCode Then
                            ' Extrahiere den Inhalt der Antwort
                            Dim respData As RespString = JsonConvert.DeserializeObject(Of RespString)(Await responseMessage.Content.ReadAsStringAsync().ConfigureAwait(False))
                            ' The response's d field carries the macro array as a JSON string, so
                            ' it is deserialized a second time. When the status is not a success
                            ' or d is empty, MacroList keeps its previous contents. A parse
                            ' failure resets it to an empty list.
                            If Not String.IsNullOrEmpty(respData.d) Then
                                Try
                                    MacroList = JsonConvert.DeserializeObject(Of List(Of JObject))(respData.d)
                                Catch ex As Exception
                                    MacroList = New List(Of JObject)()
                                    DebugWrite("GetMacroString", "Fehler beim Deserializieren der Macros")
                                End Try
                            Else
                                DebugWrite("GetMacroString", "Der Macrostring ist null oder leer")
                            End If
                        Else
                            DebugWrite("GetMacroString", "Fehler beim Laden der Macros aus der Cloud")
                        End If
                    Catch ex As Exception
                        If Not String.IsNullOrEmpty(ex.Message) Then
                            If ex.InnerException IsNot Nothing Then
                                WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("GetMacroString")))
                            Else
                                WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("GetMacroString")))
                            End If
                        End If
                    End Try

                End Using


            End If

            ' This second search runs only when the first one found nothing, and it compares the
            ' name as a string. After a failed reload, the same old list is searched again and the
            ' result is usually still Nothing.
            If token Is Nothing Then
                token = MacroList.Find(Function(name) name(keyName).ToString() = macroname)

            End If
            If token IsNot Nothing Then
                ' If the matching entry has no "macrotext" property, ToString throws and the outer
                ' Catch returns "".
                macrostring = token("macrotext").ToString()
            Else
                DebugWrite("GetMacroString", $"das Macro mit dem Namen {macroname} wurde nicht gefunden")

            End If


        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("GetMacroString")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("GetMacroString")))
                End If
            End If
        End Try
        Return macrostring
    End Function

    ''' <summary>
    ''' The result is a JSON text such as {"HasNetwork":true,"URLReachable":false}. URLReachable is
    ''' null when no URL is given. Any exception, such as a DNS failure, the 5-second timeout or an
    ''' invalid URL, returns the literal "false" instead of that object.
    ''' </summary>
    Public Async Function CheckNetAndURLAsync(url As String) As Task(Of String)
        Dim resultJSON As String = "false"
        Try
            Dim ret As Object = New ExpandoObject()
            ' This only tells whether some network interface is up. It does not show that the
            ' internet or the URL can be reached.
            Dim hasNetwork As Boolean = NetworkInterface.GetIsNetworkAvailable()
            ret.HasNetwork = hasNetwork
            ret.URLReachable = Nothing

            If Not String.IsNullOrEmpty(url) Then
                Using client = GetHTTPClient()
                    ' Timeout für den Client festlegen (optional)
                    client.Timeout = TimeSpan.FromSeconds(5)

                    ' HEAD-Request erstellen
                    Dim request As New HttpRequestMessage(HttpMethod.Head, url)

                    ' Request senden und Antwort erhalten
                    Dim response As HttpResponseMessage = Await client.SendAsync(request)

                    ' Prüfen, ob die Anfrage erfolgreich war
                    If response.IsSuccessStatusCode Then
                        ' Only a 2xx answer counts as reachable. A server that rejects HEAD
                        ' requests, for example with 405, is reported as unreachable even though
                        ' it answered.
                        DebugWrite("CheckNetAndURLAsync", $"HEAD-Request erfolgreich, Webseite erreichbar, URL: {url}")
                        ret.URLReachable = True
                    Else
                        ' Optional: Rückmeldung bei Webserver-Fehlern
                        DebugWrite("CheckNetAndURLAsync", $"Webserver antwortet mit Statuscode: {CInt(response.StatusCode)} ({response.ReasonPhrase}), URL: {url}")
                        ret.URLReachable = False
                    End If
                End Using
            End If

            ' Null values are included so the caller always sees the URLReachable key. For
            ' example, an empty url with the network up gives
            ' {"HasNetwork":true,"URLReachable":null}.
            Dim DMCsettings As New Newtonsoft.Json.JsonSerializerSettings With {
           .NullValueHandling = NullValueHandling.Include,
           .Formatting = Formatting.None
       }
            resultJSON = JsonConvert.SerializeObject(ret, DMCsettings)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("CheckNetAndURLAsync")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("CheckNetAndURLAsync")))
                End If
            End If
        End Try
        Return resultJSON
    End Function


End Class
