Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Reads an update manifest (JSON deserialised into cosUpdate) and, for its watcher and player
    ''' entries in turn, either downloads and installs the package through
    ''' DownloadAndExtractZipAsync and DoingCosUpdate or reports why not. Outcomes other than an
    ''' install are written with WriteError and also sent with SendStatus2CD. The optional parameter
    ''' is either a manifest URL alone or "url;true", where true forces installation even when
    ''' versions match.
    ''' </summary>
    Public Async Function MakeCosUpdate(parameter As String) As Task

        Try
            Dim directupdateall As Boolean = False

            ' With loadurl Nothing, the null-conditional yields a null Boolean and Not keeps it
            ' null, so the If treats the whole condition as False and the update is skipped. It is
            ' also skipped when loadurl starts with the prefix (compared in lowercase) or did is
            ' empty.
            If Not Player.loadurl?.ToLower.StartsWith("https://cdpo") AndAlso
                Not String.IsNullOrEmpty(did) Then

                ' IsVWatcherAlive returns text, so only the exact string "false" aborts the update
                ' here.
                If IsVWatcherAlive() = "false" Then
                    Dim dcrstat As New DCRStatusJSON With {
                                  .cr_error = "MakeUpdate: cosWatcher nicht alive --> Update abgebrochen",
                                  .cr_errortimestamp = System.DateTime.Now.ToString()
                              }

                    WriteError(dcrstat.cr_error)
                    Await SendStatus2CD(dcrstat)
                    Exit Function
                End If
                ' Default manifest URL, kept when parameter is empty.
                Dim local_url_cosUpdate As String = "https://download.example/Windows/Player/V200/Update/update.txt"
                ' The client is disposed in the Finally below, so it is not usable after this
                ' method returns.
                Dim client As HttpClient = GetHTTPClient()
                Dim response As New HttpResponseMessage

                Try
                    If Not String.IsNullOrEmpty(parameter) Then
                        Dim parts As String() = parameter.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

                        If parts.Length > 1 Then
                            local_url_cosUpdate = parts(0).Trim(""""c).Trim()
                            If parts(1).Trim().ToLower() = "true" Then
                                directupdateall = True
                            End If
                        Else
                            ' Nur URL
                            local_url_cosUpdate = parameter.Trim(""""c).Trim() ' trimm is ok here
                        End If

                    End If

                    ' Exit Try leaves through the Finally and ends the method without sending any
                    ' status.
                    If String.IsNullOrEmpty(local_url_cosUpdate) Then
                        Exit Try
                    End If
                    ' The marker files updatevp.txt and updatevw.txt stand for a player or watcher
                    ' update still in progress. Once CheckUpdateFileCleanup has run, either marker
                    ' that is still present blocks a new update.
                    CheckUpdateFileCleanup(Path.Combine(UpdateDir, "updatevp.txt"), 15)
                    CheckUpdateFileCleanup(Path.Combine(UpdateDir, "updatevw.txt"), 15)
                    If File.Exists(Path.Combine(UpdateDir, "updatevp.txt")) OrElse File.Exists(Path.Combine(UpdateDir, "updatevw.txt")) Then
                        GoTo showUpdateinProgress
                    End If
                    ' ConfigureAwait(False) lets the rest of this method resume on a thread-pool
                    ' thread, so nothing after this point can rely on running on the form's UI
                    ' thread.
                    Dim responseContent As String = Await client.GetStringAsync(local_url_cosUpdate).ConfigureAwait(False)

                    Dim apiResponse As String = responseContent

                    ' Deserialisiere die JSON-Antwort
                    Dim updateInfo As cosUpdate = JsonConvert.DeserializeObject(Of cosUpdate)(apiResponse)

                    ' JsonConvert returns Nothing for input such as the JSON literal null, and the
                    ' method then ends without a report.
                    If updateInfo Is Nothing Then
                        Exit Try
                    End If
                    ' The watcher is only updated when its manifest entry has both version and url
                    ' and an installed cosWatcher.exe exists to compare against.
                    If updateInfo IsNot Nothing AndAlso
                updateInfo.coswatcher IsNot Nothing _
                AndAlso Not String.IsNullOrEmpty(updateInfo.coswatcher.version) _
                AndAlso Not String.IsNullOrEmpty(updateInfo.coswatcher.url) _
                AndAlso File.Exists(Path.Combine(ExeDir, "cosWatcher.exe")) Then

                        Dim vificosw As FileVersionInfo = FileVersionInfo.GetVersionInfo(Path.Combine(ExeDir, "cosWatcher.exe"))
                        If vificosw IsNot Nothing Then
                            Dim currentversion As String = vificosw.FileVersion

                            ' Versions are compared as plain strings ignoring case, so any textual
                            ' difference, including an older manifest version, leads to
                            ' installation. A match is skipped unless directupdateall forces the
                            ' install.
                            If String.Compare(currentversion, updateInfo.coswatcher.version, True) = 0 AndAlso Not directupdateall Then
                                Dim dcrstat As New DCRStatusJSON With {
                                    .cr_error = $"MakeCosUpdate: cosWatcher: Die aktuelle Version {currentversion} ist identisch mit der Update Version {updateInfo.coswatcher.version}. Update wird nicht durchgeführt",
                                    .cr_errortimestamp = System.DateTime.Now.ToString
                                    }
                                WriteError(dcrstat.cr_error)
                                Await SendStatus2CD(dcrstat)
                            Else
                                ' do update
                                ' download file
                                Dim watcherupdatedir As String = Path.Combine(UpdateDir, "coswatcher")
                                ' The package is unpacked into UpdateDir\coswatcher, and
                                ' DoingCosUpdate is only called after both the download and the
                                ' extraction succeed.
                                If Await DownloadAndExtractZipAsync(updateInfo.coswatcher.url, watcherupdatedir) Then
                                    Await DoingCosUpdate("watcher", watcherupdatedir, updateInfo.coswatcher.version)
                                Else
                                    Dim dcrstat As New DCRStatusJSON With {
                                        .cr_error = "MakeCosUpdate: cosWatcher: Fehler beim Download und/oder Extract von " & updateInfo.coswatcher.url,
                                        .cr_errortimestamp = System.DateTime.Now.ToString
                                    }
                                    WriteError(dcrstat.cr_error)
                                    Await SendStatus2CD(dcrstat)

                                End If

                            End If
                        End If
                    ElseIf updateInfo.coswatcher IsNot Nothing AndAlso
                        Not String.IsNullOrEmpty(updateInfo.coswatcher.version) AndAlso
                        Not String.IsNullOrEmpty(updateInfo.coswatcher.url) AndAlso
                        Not File.Exists(Path.Combine(ExeDir, "cosWatcher.exe")) Then

                        ' Reached only when the watcher entry is complete but cosWatcher.exe is
                        ' missing; an incomplete entry produces no message at all.
                        Dim dcrstat As New DCRStatusJSON With {
                                   .cr_error = "MakeCosUpdate: cosWatcher: cosWatcher.exe existiert nicht",
                                   .cr_errortimestamp = System.DateTime.Now.ToString()
                                }
                        WriteError(dcrstat.cr_error)
                        Await SendStatus2CD(dcrstat)
                    End If


                    ' The player check runs whatever the watcher outcome was, so one manifest can
                    ' update both, watcher first and then player.
                    If updateInfo IsNot Nothing AndAlso
                updateInfo.cosplayer IsNot Nothing _
                AndAlso Not String.IsNullOrEmpty(updateInfo.cosplayer.version) _
                AndAlso Not String.IsNullOrEmpty(updateInfo.cosplayer.url) _
                AndAlso File.Exists(Path.Combine(ExeDir, "cosPlayer.exe")) Then

                        Dim vificosp As FileVersionInfo = FileVersionInfo.GetVersionInfo(Path.Combine(ExeDir, "cosPlayer.exe"))
                        If vificosp Is Nothing Then
                            ' Leaves without any status report for the player.
                            Exit Try
                        End If
                        Dim currentversion As String = vificosp.FileVersion

                        ' Same case-insensitive string comparison and force rule as for the
                        ' watcher.
                        If String.Compare(currentversion, updateInfo.cosplayer.version, True) = 0 AndAlso Not directupdateall Then
                            Dim dcrstat As New DCRStatusJSON With {
                                .cr_error = $"MakeCosUpdate: cosPlayer: Die aktuelle Version {currentversion} ist identisch mit der Update Version {updateInfo.cosplayer.version}. Update wird nicht durchgeführt",
                                .cr_errortimestamp = System.DateTime.Now.ToString
                            }
                            WriteError(dcrstat.cr_error)
                            Await SendStatus2CD(dcrstat)
                        Else
                            ' do update
                            ' download file
                            Dim playerupdatedir As String = Path.Combine(UpdateDir, "cosplayer")
                            ' The player uses its own subfolder, UpdateDir\cosplayer, so its
                            ' package is kept apart from the watcher package extracted earlier.
                            If Await DownloadAndExtractZipAsync(updateInfo.cosplayer.url, playerupdatedir) Then
                                Await DoingCosUpdate("player", playerupdatedir, updateInfo.cosplayer.version)
                            Else
                                Dim dcrstat As New DCRStatusJSON With {
                                    .cr_error = "MakeCosUpdate: cosPlayer: Fehler beim Download und/oder Extract von " & updateInfo.cosplayer.url,
                                    .cr_errortimestamp = System.DateTime.Now.ToString
                                }
                                WriteError(dcrstat.cr_error)
                                Await SendStatus2CD(dcrstat)

                            End If

                        End If
                    End If
                    ' Ends the normal path here so execution does not fall into the in-progress
                    ' report below, which is reached only through the GoTo.
                    Exit Try


showUpdateinProgress:
                    ' show updates in progress
                    Dim watcherPresent As Boolean = File.Exists(Path.Combine(UpdateDir, "updatevw.txt"))
                    Dim playerPresent As Boolean = File.Exists(Path.Combine(UpdateDir, "updatevp.txt"))

                    Dim dcrstat1 As New DCRStatusJSON With {
                                .cr_error = $"MakeCosUpdate: Update in Progress: cosPlayerUpdate: {playerPresent}, cosWatcherUpdate: {watcherPresent}",
                                .cr_errortimestamp = System.DateTime.Now.ToString()
                            }

                    WriteError(dcrstat1.cr_error)
                    Await SendStatus2CD(dcrstat1)

                Catch ex As Exception
                    ' Logs the message plus the deepest of at most two levels of inner exception.
                    ' An exception with an empty message is not logged.
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                        Else
                            WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                        End If
                    End If

                Finally
                    If client IsNot Nothing Then client.Dispose()
                    If response IsNot Nothing Then response.Dispose()

                End Try
            End If

        Catch ex As Exception
            ' Catches failures outside the inner Try, such as those from IsVWatcherAlive or from
            ' sending the status when the watcher is not alive.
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
    ''' Downloads a zip from zipUrl into targetDir\ziptemp, streams it to disk, extracts it into
    ''' targetDir and returns True. A failure is logged and yields False, and the temporary zip and
    ''' its folder are removed on both paths.
    ''' </summary>
    Public Async Function DownloadAndExtractZipAsync(zipUrl As String, targetDir As String, Optional overwrite As Boolean = True) As Task(Of Boolean)

        Dim ziptempdir As String = ""

        Try
            ' An empty URL or target returns False before the file system is touched.
            If String.IsNullOrEmpty(zipUrl) OrElse String.IsNullOrEmpty(targetDir) Then
                Return False
            End If
            If Not Directory.Exists(targetDir) Then
                Directory.CreateDirectory(targetDir)
            Else
                ' An existing targetDir is passed to DeleteDirectoryRecursive before the new
                ' package lands in it.
                DeleteDirectoryRecursive(targetDir)
            End If
            ziptempdir = Path.Combine(targetDir, "ziptemp")
            ' CreateDirectory also creates missing parents, so ziptemp exists afterwards whatever
            ' DeleteDirectoryRecursive left of targetDir.
            If Not Directory.Exists(ziptempdir) Then
                Directory.CreateDirectory(ziptempdir)
            Else
                DeleteDirectoryRecursive(ziptempdir)
            End If
            Dim tempZipPath As String = Path.Combine(ziptempdir, "update_temp_.zip")

            Try

                Using client = GetHTTPClient()
                    ' ResponseHeadersRead returns as soon as the headers arrive, so the body is
                    ' streamed straight to the file rather than buffered in memory.
                    ' EnsureSuccessStatusCode throws on a non-success status, which lands in the
                    ' Catch below.
                    Using response As HttpResponseMessage = Await client.GetAsync(zipUrl, HttpCompletionOption.ResponseHeadersRead)
                        response.EnsureSuccessStatusCode()

                        ' FileMode.Create replaces any leftover zip of the same name. End Using
                        ' closes the file before ExtractToDirectory opens it.
                        Using zipFileStream = New FileStream(tempZipPath, FileMode.Create, FileAccess.Write, FileShare.None)
                            Await response.Content.CopyToAsync(zipFileStream)
                        End Using
                    End Using
                End Using

                ' Extrahieren der Zip-Datei
                System.IO.Compression.ZipFile.ExtractToDirectory(tempZipPath, targetDir)

                ' The Finally still runs after this Return, so the temporary zip is deleted after
                ' extraction.
                Return True
            Catch ex As Exception
                ' A failure while logging is swallowed so the method still reaches Return False.
                Try
                    WriteError($"DownloadAndExtractZipAsync: Download: Fehlermeldung: {ex.Message}")
                Catch

                End Try
            Finally
                ' Cleanup errors are ignored so they cannot replace the method's result.
                Try
                    If File.Exists(tempZipPath) Then File.Delete(tempZipPath)
                    If Directory.Exists(ziptempdir) Then Directory.Delete(ziptempdir, True)
                Catch

                End Try
            End Try
        Catch ex As Exception
            ' Handles errors from preparing the directories; execution then falls through to
            ' Return False.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
        ' Reached after an exception caught by either handler.
        Return False
    End Function

End Class
