' Uploads text to the customer server's SaveStringInFile endpoint as the form class's background
' reporting. GetTVID reads the ClientID registry value and sends a status text about it.
' UploadItemReportFiles sends each finished JSON report and deletes the uploaded ones. Both fetch
' a token through GetJWT only when jwt is empty, wrap a WebData in an UploadData object, and count
' an upload as done only when the unwrapped reply reads true. Errors are caught inside, because
' Async Sub callers cannot await or catch them.
Imports System.Dynamic
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits Form

#Region "Get Data"


    Public Async Sub GetTVID(ByVal parameter As String)

        Using client As HttpClient = GetHTTPClient()
            Dim httpresult As New HttpResponseMessage()
            Using httpresult
                Try

                    Dim RegPath As String = ""
                    Dim RegKeyName As String = "ClientID"
                    Dim tvid As String = ""

                    ' A 64-bit process reads the Wow6432Node branch, where values written by a
                    ' 32-bit installer appear in the 64-bit registry view.
                    If Environment.Is64BitProcess Then

                        RegPath = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\TeamViewer"

                    Else

                        RegPath = "HKEY_LOCAL_MACHINE\SOFTWARE\TeamViewer"

                    End If

                    ' jwt is shared state, so a token fetched here is reused by later calls until
                    ' something clears it.
                    If String.IsNullOrEmpty(jwt) Then

                        Await GetJWT()

                    End If

                    Dim wd As New WebData

                    wd.RSSFeedPath = $"devices/vp/{did}"
                    wd.RSSFeedName = $"tvid.txt"
                    wd.UserID = did
                    wd.Customer = Customer
                    wd.hash = jwt

                    Try

                        ' GetValue returns the "notexist" default when the key exists but the
                        ' value does not, and Nothing when the key is missing; CStr turns Nothing
                        ' into an empty string, so the next check covers both cases.
                        tvid = CStr(Registry.GetValue(RegPath, RegKeyName, "notexist"))

                        If String.IsNullOrEmpty(tvid) OrElse tvid = "notexist" Then

                            wd.XML = $"File Load Date: {DateTime.Now.ToString()}{vbNewLine}Der Registry Key {RegPath}\{RegKeyName} existiert nicht oder ist null oder leer"

                        Else

                            wd.XML = $"File Load Date: {DateTime.Now.ToString()}{vbNewLine}Die TeamViewer ID lautet: {tvid}"

                        End If

                    Catch ex As Exception

                        ' A registry read failure still produces a text, so the upload below runs
                        ' in every case.
                        wd.XML = $"File Load Date: {DateTime.Now.ToString()}{vbNewLine}Fehler beim Lesen des Registry Keys {RegPath}\{RegKeyName}.{vbNewLine}Fehlermeldung: {ex.Message}"

                    End Try

                    Dim json_settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .Formatting = Formatting.None}

                    ' The ExpandoObject gives the JSON the shape {"UploadData":{...}}, and
                    ' NullValueHandling.Ignore leaves unset WebData fields out.
                    Dim exp As Object = New ExpandoObject()

                    exp.UploadData = wd
                    Dim data As String = JsonConvert.SerializeObject(exp, json_settings)

                    Dim Url As String = $"{CustomerUrl}/FileManagement.svc/SaveStringInFile"

                    httpresult = Await client.PostAsync(Url, New StringContent(data, Encoding.UTF8, "application/json")).ConfigureAwait(False)

                    If httpresult.IsSuccessStatusCode Then

                        Dim strResult As String = Await httpresult.Content.ReadAsStringAsync.ConfigureAwait(False)

                        ' Drops the first five characters and the last one, then the quotes; for
                        ' the 12-character reply {"d":"true"}, Substring(5, 6) gives "true" with
                        ' quotes, and Trim leaves true. The length is taken before Replace runs.
                        strResult = strResult.Replace("\/", "/").Substring(5, strResult.Length - 6).Trim(ControlChars.Quote)

                        If strResult.ToLower = "true" Then

                            DebugWrite("GetErrorLog", "TV ID erfolgreich gesendet.")

                        Else

                            DebugWrite("GetErrorLog", "Fehler beim Senden der TV ID")

                        End If

                    Else

                        ' A non-success status is logged like a false reply, with no retry.
                        DebugWrite("GetErrorLog", "Fehler beim Senden der TV ID")

                    End If

                Catch ex As Exception

                    If Not String.IsNullOrEmpty(ex.Message) Then

                        If ex.InnerException IsNot Nothing Then

                            ' Only two levels of inner exceptions are looked at; the deeper
                            ' message is preferred when it exists.
                            WriteError($"{GetCaller("GetTVID")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")

                        Else

                            WriteError($"{GetCaller("GetTVID")}: Fehlermeldung: {ex.Message}")

                        End If

                    End If

                Finally

                    ' The Using above holds only the empty message made first; the response of
                    ' the post is released here.
                    httpresult.Dispose()

                End Try

            End Using

        End Using

    End Sub

#End Region

#Region "ItemReports"

    Public Async Sub UploadItemReportFiles()

        Dim client As HttpClient = GetHTTPClient()
        Using client
            Dim httpresult As New HttpResponseMessage()
            Using httpresult
                Try

                    ' Only the top folder is searched, and files already renamed to _2del do not
                    ' match *.json.
                    Dim Files As String() = Directory.GetFiles(ItemReportPath, "*.json")

                    Dim uploadedfiles As New List(Of String)

                    Dim FilesCountNotDeleted As New List(Of String)

                    For Each StrFile As String In Files

                        ' The date is the name part before the first underscore; a name with no
                        ' underscore makes Substring throw, which ends the whole pass in the outer
                        ' Catch.
                        Dim fileDateStr As String = IO.Path.GetFileName(StrFile).Substring(0, IO.Path.GetFileName(StrFile).IndexOf("_"))
                        Dim fileDate As DateTime

                        If DateTime.TryParseExact(fileDateStr, ItemReportDateFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fileDate) Then

                            ' Only reports dated before today are sent, so today's file is left in
                            ' place for this run.
                            If fileDate < DateTime.Now.Date Then

                                Dim validatedUri As Uri = Nothing

                                ' GetFiles returns full paths when ItemReportPath is absolute, so
                                ' this passes for them; a path that fails here is skipped and
                                ' never deleted.
                                If System.Uri.TryCreate(StrFile, UriKind.Absolute, validatedUri) Then

                                    If String.IsNullOrEmpty(jwt) Then

                                        Await GetJWT()

                                    End If


                                    Dim wd As New WebData

                                    wd.RSSFeedPath = $"devices/vp/{did}/ItemReport"
                                    wd.RSSFeedName = IO.Path.GetFileName(StrFile)

                                    wd.XML = IO.File.ReadAllText(StrFile, Encoding.UTF8)

                                    wd.UserID = did
                                    wd.Customer = Customer
                                    wd.hash = jwt


                                    Dim json_settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .Formatting = Formatting.None}

                                    Dim exp As Object = New ExpandoObject()

                                    exp.UploadData = wd
                                    Dim data As String = JsonConvert.SerializeObject(exp, json_settings)

                                    ' Each file gets its own client, disposed after its post, so
                                    ' the Finally only has to release the last one.
                                    client = GetHTTPClient()

                                    Dim Url As String = $"{CustomerUrl}/FileManagement.svc/SaveStringInFile"

                                    httpresult = Await client.PostAsync(Url, New StringContent(data, Encoding.UTF8, "application/json")).ConfigureAwait(False)

                                    If httpresult.IsSuccessStatusCode Then

                                        Dim strResult As String = Await httpresult.Content.ReadAsStringAsync.ConfigureAwait(False)

                                        strResult = strResult.Replace("\/", "/").Substring(5, strResult.Length - 6).Trim(ControlChars.Quote)

                                        If strResult.ToLower = "true" Then

                                            ' Only files whose upload the server confirmed are
                                            ' queued for deletion; the others stay and are tried
                                            ' again on the next call.
                                            uploadedfiles.Add(StrFile)

                                        End If

                                    End If


                                    httpresult.Dispose()
                                    client.Dispose()

                                End If

                            End If

                        End If

                    Next

                    ' Deletion waits until every upload is done, so a failed delete cannot
                    ' interrupt the uploads.
                    For Each StrFile As String In uploadedfiles

                        Try

                            IO.File.Delete(StrFile)

                        Catch ex As Exception

                            FilesCountNotDeleted.Add(StrFile)

                        End Try

                    Next

                    For Each StrFile As String In FilesCountNotDeleted

                        Try

                            ' Rename is the Visual Basic file function; the new name ends in
                            ' .json_2del, so the file no longer matches *.json and cannot be
                            ' uploaded twice.
                            Rename(StrFile, $"{StrFile}_2del")

                        Catch ex As Exception

                        End Try

                    Next


                    ' Renamed files from this run and earlier runs are retried here; one still
                    ' locked stays until a later call.
                    Dim FilesOld As String() = Directory.GetFiles(ItemReportPath, "*.json_2del")

                    For Each StrFile As String In FilesOld

                        Try

                            IO.File.Delete(StrFile)

                        Catch ex As Exception

                        End Try

                    Next


                Catch ex As Exception

                    If Not String.IsNullOrEmpty(ex.Message) Then

                        If ex.InnerException IsNot Nothing Then

                            WriteError($"{GetCaller("UploadItemReportFiles")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")

                        Else

                            WriteError($"{GetCaller("UploadItemReportFiles")}: Fehlermeldung: {ex.Message}")

                        End If

                    End If

                Finally

                    ' The client and response of a file whose upload threw are released here.
                    httpresult.Dispose()
                    client.Dispose()

                End Try


            End Using

        End Using

    End Sub

#End Region

End Class
