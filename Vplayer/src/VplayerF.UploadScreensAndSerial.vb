' Uploads the player's screens.json, config.json and serial settings to the customer server, then
' prunes old local backup copies. UploadConfig_Screens sends the screens file only when the load
' URL lacks a particular prefix, a device id exists and display enumeration is on. It then
' separately prunes config backups, uploads config.json through ManageConfigFile and calls
' UploadConfig_hw. Both methods wrap their JSON in a WebData object, fetch a JWT first if none is
' held, and post to the SaveStringInFile endpoint under CustomerUrl. Only exceptions, not negative
' server replies, trigger a status report through SendStatus2CD.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing.Design
Imports System.Drawing.Imaging
Imports System.Dynamic
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Pipes
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports pellaVik
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits Form


    Private Async Function UploadConfig_Screens() As Task
        Try
            ' The screens part runs only if all three hold: the load URL does not start with the
            ' prefix, did is non-empty and Player.EnumDisplays is True. The config part below
            ' re-checks only the first two, so it still runs when display enumeration is off.
            If Not (Player.loadurl.ToLower.StartsWith("https://cdpo") OrElse String.IsNullOrEmpty(did) OrElse Not Player.EnumDisplays) Then
                Dim backupfiles() As String = Directory.GetFiles(ExeDir, "screens.json_2*", SearchOption.TopDirectoryOnly)
                ' Sorting by name puts the oldest-named backups first, so the loop below deletes
                ' from the start of the list.
                backupfiles = backupfiles.OrderBy(Function(x) x).ToArray
                If backupfiles.Length >= MaxBackup Then
                    ' d1 is how many files to delete. Example: MaxBackup 5 and 7 files gives d1 =
                    ' 2, so the first two sorted names are removed and five remain. With exactly
                    ' MaxBackup files d1 is 0 and nothing is deleted.
                    Dim d1 As Integer = backupfiles.Count - MaxBackup
                    Dim d As Integer = 1
                    For Each backupfile In backupfiles
                        If d > d1 Then Exit For
                        Try
                            ' A file that cannot be deleted is skipped silently and still counts
                            ' toward d1.
                            File.Delete(backupfile)
                        Catch ex As Exception
                        End Try
                        d = d + 1
                    Next
                End If

                Dim client As HttpClient = GetHTTPClient()
                ' This placeholder is replaced by the PostAsync result. The Finally block disposes
                ' whichever instance is held.
                Dim response As New HttpResponseMessage
                ' returncode is set only in the Catch, so it marks "an exception occurred", not a
                ' rejected upload.
                Dim returncode As Boolean = False
                Try
                    ' The check is made on Player.loadurl, but the post goes to CustomerUrl. If
                    ' loadurl is not absolute, nothing is sent and no error is flagged.
                    If Uri.TryCreate(Player.loadurl, UriKind.Absolute, Nothing) Then
                        Dim jsonSerializerSettings As New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Include, .Formatting = Formatting.Indented}
                        Dim inputsjsonstr As String = File.ReadAllText(ScreensFile, Encoding.UTF8)
                        If String.IsNullOrEmpty(jwt) Then
                            ' jwt is read into WebData.hash only after this call completes.
                            Await GetJWT()
                        End If
                        ' The file's JSON text travels in the XML field. RSSFeedPath and
                        ' RSSFeedName give the server folder devices/vp/<did> and the file name.
                        Dim wd As New WebData With {.RSSFeedPath = "devices/vp/" & did, .RSSFeedName = "screens.json", .XML = inputsjsonstr, .UserID = did, .Customer = Customer, .hash = jwt}
                        Dim uploadobj As Object = New ExpandoObject()
                        ' Late-bound member assignment on an Object creates a single top-level
                        ' "UploadData" property in the serialized body.
                        uploadobj.UploadData = wd
                        Dim uploadjsonstring As String = JsonConvert.SerializeObject(uploadobj, jsonSerializerSettings)
                        ' ConfigureAwait(False) lets the remaining code run on a thread-pool
                        ' thread instead of the form's UI thread.
                        response = Await client.PostAsync(String.Format("{0}/FileManagement.svc/SaveStringInFile", CustomerUrl), New StringContent(uploadjsonstring, Encoding.UTF8, "application/json")).ConfigureAwait(False)
                        If response.IsSuccessStatusCode Then
                            Dim responsestr As String = Await response.Content.ReadAsStringAsync.ConfigureAwait(False)
                            Dim jData As RespString = JsonConvert.DeserializeObject(Of RespString)(responsestr)
                            ' The upload counts as successful only when the reply deserializes to
                            ' a RespString whose d equals "true", ignoring case. Any other reply
                            ' is just logged.
                            If Not String.IsNullOrEmpty(jData?.d) AndAlso jData.d.ToLower = "true" Then
                                DebugWrite("UploadConfig_Screens Upload screens.json", "erfolgreich gesendet.")
                            Else
                                DebugWrite("UploadConfig_Screens Upload screens.json", "Fehler beim Senden")
                            End If
                        Else
                            DebugWrite("UploadConfig_Screens Upload screens.json", "Fehler beim Senden")
                        End If
                    End If
                Catch ex As Exception
                    returncode = True
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            ' Reports the inner exception's own inner message when there is one,
                            ' so at most two levels down are shown.
                            WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("UploadConfig_Screens")))
                        Else
                            WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("UploadConfig_Screens")))
                        End If
                    End If
                Finally
                    client?.Dispose()
                    response?.Dispose()
                End Try
                If returncode Then
                    ' DateTime.Now.ToString uses the current culture's format.
                    Dim dcrstats As New DCRStatusJSON With {.cr_error = "UploadConfig_Screens Upload Screens.json Error", .cr_errortimestamp = DateTime.Now.ToString}
                    Await SendStatus2CD(dcrstats)
                End If
            End If


            ' Reached whether or not the screens upload ran or failed, because its exceptions are
            ' caught above.
            If Player.loadurl.ToLower.StartsWith("https://cdpo") OrElse String.IsNullOrEmpty(did) Then Exit Function
            ' Same pruning rule as for the screens backups, applied to config.json backups.
            Dim backupfiles_config() As String = Directory.GetFiles(ExeDir, "config.json_2*", SearchOption.TopDirectoryOnly)
            backupfiles_config = backupfiles_config.OrderBy(Function(x) x).ToArray
            If backupfiles_config.Length >= MaxBackup Then
                Dim d1 As Integer = backupfiles_config.Count - MaxBackup
                Dim d As Integer = 1
                For Each backupfile In backupfiles_config
                    If d > d1 Then Exit For
                    Try
                        File.Delete(backupfile)
                    Catch ex As Exception
                    End Try
                    d = d + 1
                Next
            End If

            Dim uploadconfigurl As String = String.Format("{0}/devices/vp/{1}/config.json", CustomerUrl, did)
            ' Uploads config.json to a URL under CustomerUrl built from did. UploadConfig_hw is
            ' awaited only after this call finishes.
            Await ManageConfigFile("upload", uploadconfigurl, "false", "false")
            Await UploadConfig_hw(False)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("UploadConfig_Screens")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("UploadConfig_Screens")))
                End If
            End If
        End Try

    End Function


    ''' <summary>
    ''' Serializes the given SerialFile object itself, not a file on disk, and stores it on the
    ''' server as serial.json. It uses the same request shape as the screens upload but has no
    ''' display check and no backup pruning. A failed upload that throws is reported through
    ''' SendStatus2CD.
    ''' </summary>
    Private Async Function UploadConfig_Serial(serialcomm As SerialFile) As Task
        Try
            If Player.loadurl.ToLower.StartsWith("https://cdpo") OrElse String.IsNullOrEmpty(did) Then Exit Function
            Dim client As HttpClient = GetHTTPClient()
            Dim response As New HttpResponseMessage
            Dim returncode As Boolean = False
            Try
                Dim jsonSerializerSettings As New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Include, .Formatting = Formatting.Indented}
                ' Null properties are written out and indentation is applied, so the server copy
                ' is formatted JSON with all fields present.
                Dim serialstr As String = JsonConvert.SerializeObject(serialcomm, jsonSerializerSettings)
                If String.IsNullOrEmpty(jwt) Then
                    Await GetJWT()
                End If
                Dim wd As New WebData With {.RSSFeedPath = "devices/vp/" & did, .RSSFeedName = "serial.json", .XML = serialstr, .UserID = did, .Customer = Customer, .hash = jwt}
                Dim uploadobj As Object = New ExpandoObject()
                uploadobj.UploadData = wd
                Dim uploadjsonstring As String = JsonConvert.SerializeObject(uploadobj, jsonSerializerSettings)
                response = Await client.PostAsync(String.Format("{0}/FileManagement.svc/SaveStringInFile", CustomerUrl), New StringContent(uploadjsonstring, Encoding.UTF8, "application/json")).ConfigureAwait(False)
                If response.IsSuccessStatusCode Then
                    Dim responsestr As String = Await response.Content.ReadAsStringAsync.ConfigureAwait(False)
                    Dim jData As RespString = JsonConvert.DeserializeObject(Of RespString)(responsestr)
                    ' A non-"true" or unparsable d value is logged as a failure, but returncode
                    ' stays False, so no status report follows.
                    If Not String.IsNullOrEmpty(jData?.d) AndAlso jData.d.ToLower = "true" Then
                        DebugWrite("Upload serial.json", "erfolgreich gesendet.")
                    Else
                        DebugWrite("Upload serial.json", "Fehler beim Senden")
                    End If
                Else
                    DebugWrite("Upload serial.json", "Fehler beim Senden")
                End If
            Catch ex As Exception
                returncode = True
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("UploadConfig_Serial")))
                    Else
                        WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("UploadConfig_Serial")))
                    End If
                End If
            Finally
                client?.Dispose()
                response?.Dispose()
            End Try
            ' Runs after the Finally block, when client and response are already disposed.
            ' SendStatus2CD therefore works independently of them.
            If returncode Then
                Dim dcrstats As New DCRStatusJSON With {.cr_error = "Upload serial.json Error", .cr_errortimestamp = DateTime.Now.ToString}
                Await SendStatus2CD(dcrstats)
            End If
        Catch ex As Exception
            ' Catches failures outside the inner Try, including an exception from SendStatus2CD
            ' itself.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("UploadConfig_Serial")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("UploadConfig_Serial")))
                End If
            End If
        End Try

    End Function
End Class
