Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json
Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' True when a failed download means the server has no such file (404). The HttpRequestException
    ''' of .NET Framework carries no status code, only its message names it.
    ''' </summary>
    Private Shared Function IsMissingFile(ex As Exception) As Boolean
        ' A message that contains the characters 404 anywhere counts as a missing file. The result
        ' therefore depends on how the exception message is worded.
        Return ex.Message.Contains("404")
    End Function

    ''' <summary>
    ''' Compares the cloud config.json version with ConfigData.version and sets UploadConfigJSON for
    ''' a later upload. It returns True only when a newer cloud copy replaced the local file. When
    ''' the player set also changed, it fetches the command file, stops cosWatcher and starts
    ''' cosStart.cmd.
    ''' </summary>
    Private Async Function CheckConfigVersion() As Task(Of Boolean)

        Dim downloadit As Boolean = False

        ' Both objects are disposed when the Using ends, on every path, including the early
        ' Return.
        Using client = GetHTTPClient(), ht As New HttpResponseMessage


            Try


                ' Without a server URL or device id nothing can be fetched. The local config is
                ' marked for upload and False is returned.
                If String.IsNullOrEmpty(CustomerUrl) = True OrElse String.IsNullOrEmpty(did) = True Then
                    downloadit = False
                    UploadConfigJSON = True
                    Return downloadit
                End If

                Dim url As String = $"{CustomerUrl}/devices/vp/{did}/config.json"

                Dim ConfigJSON As String = ""
                Dim cloudUnreadable As Boolean = False
                ' A failed download leaves ConfigJSON empty, and the empty-content branch below
                ' handles it. Only cloudUnreadable records whether the cause was a missing file.
                Try
                    ConfigJSON = Await client.GetStringAsync(url).ConfigureAwait(False)


                Catch ex As Exception
                    ' After any error but a missing file the local config is not marked for upload.
                    cloudUnreadable = Not IsMissingFile(ex)
                End Try

                Dim newconfig As ConfigData = Nothing
                If String.IsNullOrEmpty(ConfigJSON) = False Then
                    ' Invalid JSON throws here into the outer Catch. downloadit then stays False
                    ' and UploadConfigJSON keeps its earlier value.
                    newconfig = JsonConvert.DeserializeObject(Of ConfigData)(ConfigJSON)
                    If newconfig IsNot Nothing Then
                        ' Example: cloud 5 against local 4 downloads and clears the upload flag.
                        ' Cloud 5 against local 5 does neither. Cloud 4 against local 5 keeps the
                        ' local file and marks it for upload.
                        If ConfigData.version < newconfig.version Then
                            downloadit = True
                            'raus damit, weil sonst immer die Linux Config überschrieben wird
                            UploadConfigJSON = False
                        ElseIf ConfigData.version = newconfig.version Then
                            downloadit = False
                            UploadConfigJSON = False
                        ElseIf ConfigData.version > newconfig.version Then
                            downloadit = False
                            UploadConfigJSON = True
                        End If


                    Else
                        downloadit = False
                        ' A reply that deserializes to Nothing is treated like a missing cloud
                        ' file, so the local config is marked for upload.
                        UploadConfigJSON = True
                    End If
                Else
                    downloadit = False
                    ' Example: a 404 leaves cloudUnreadable False, so the local config is marked
                    ' for upload. A timeout sets it True, so the upload flag is cleared.
                    UploadConfigJSON = Not cloudUnreadable
                End If

                If downloadit = True Then

                    'downloaden und in CMD mode gehen


                    TrimPlayerCLA(newconfig)
                    ' Nulls are kept so the written file lists every property. It is indented for
                    ' reading.
                    Dim settings As New JsonSerializerSettings() With {
                        .NullValueHandling = NullValueHandling.Include,
                        .Formatting = Formatting.Indented
                    }

                    ConfigJSON = JsonConvert.SerializeObject(newconfig, settings)


                    ' Each replaced config is kept as a copy with a timestamp to the second. A
                    ' second replacement within the same second overwrites that copy.
                    Dim newfile As String = $"{ConfigFile}_{DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss")}"

                    If File.Exists(ConfigFile) = True Then
                        File.Copy(ConfigFile, newfile, True)
                    End If

                    ' The old .save must go first because File.Move throws when the target already
                    ' exists. The current file then becomes the new .save, so the previous config
                    ' is kept twice.
                    If File.Exists($"{ConfigFile}.save") = True Then
                        File.Delete($"{ConfigFile}.save")
                    End If

                    If File.Exists($"{ConfigFile}") = True Then
                        File.Move($"{ConfigFile}", $"{ConfigFile}.save")
                    End If

                    ' The cloud config is written only after the local file has been moved away.
                    File.WriteAllText(ConfigFile, ConfigJSON)


                    ' ConfigData still holds the old values at this point. The player comparison
                    ' below checks them against newconfig.
                    WriteError($"CheckConfigVersion: neuere Config.Json in der Cloud gefunden. Cloud Version: {newconfig.version.ToString}, lokale Version: {ConfigData.version.ToString} --> downloaded und ersetzt")

                    If newconfig IsNot Nothing Then
                        Dim playerChange As Boolean = False
                        ' A player change is a different count or different trimmed names.
                        ' Example: old players A,B and new players A,C have the same count, but
                        ' Except finds C as new and B as gone, so playerChange is True. The names
                        ' are compared with case.
                        If ConfigData.players.Count <> newconfig.players.Count Then
                            playerChange = True
                        End If

                        Dim playerlistold As New List(Of String)
                        Dim playerlistnew As New List(Of String)

                        For Each oldPlayer As player In ConfigData.players
                            playerlistold.Add(oldPlayer.name.Trim())
                        Next

                        For Each newPlayer As player In newconfig.players
                            playerlistnew.Add(newPlayer.name.Trim())
                        Next

                        'Liste mit neuen player names
                        Dim playerlistnewNames As List(Of String) = playerlistnew.Except(playerlistold).ToList

                        Dim playerlistoldNames As List(Of String) = playerlistold.Except(playerlistnew).ToList


                        If playerlistnewNames.Count > 0 Then
                            playerChange = True
                        End If

                        If playerlistoldNames.Count > 0 Then
                            playerChange = True
                        End If

                        If playerChange = True Then

                            Dim firstplayerloadurl As Uri = Nothing
                            Dim didx As String = did

                            ' The device id for the command file comes from the first player's
                            ' loadurl when its query has deviceid=, else from did. Example: for
                            ' ?x=1&deviceId=ab12&y=2, the lowercase search finds deviceid= at 5.
                            ' The text after its 9 characters is ab12&y=2, and cutting at & leaves
                            ' ab12.
                            If newconfig.players.Count > 0 AndAlso Uri.TryCreate(newconfig.players.FirstOrDefault.loadurl, UriKind.Absolute, firstplayerloadurl) Then

                                Dim qsx As String = firstplayerloadurl.Query
                                If qsx.ToLower.Contains("deviceid=") Then
                                    didx = qsx.Substring(qsx.ToLower.IndexOf("deviceid=") + 9)
                                    If didx.Contains("&") Then
                                        didx = didx.Substring(0, didx.ToLower.IndexOf("&"))
                                    End If
                                End If
                            End If
                            'download oder start cosStart.cmd
                            Dim url1 As String = $"{CustomerUrl}/devices/vp/{didx}/cosStart.txt"

                            ' Fetches cosStart.txt into CMDFile without restart or cache clearing.
                            ' ManageConfigFile logs its own errors, so the steps below run even
                            ' when the download failed.
                            Await ManageConfigFile("downloadcmd", url1, "false", "false")

                            WriteError($"CheckConfigVersion: Unterschiedliche Anzahl Player in den config.Json gefunden. Cloud Player Anzahl: {newconfig.players.Count.ToString}, lokale Player Anzahl: {ConfigData.players.Count.ToString} --> downloaded, cosWatcher gestoppen und CMD starten")

                            'cosWatcher killen
                            Dim iWait As Integer = 0

' iWait rises by 2 on each pass. Starting from 0, the label is visited twice: 0→2 loops back and
' 2→4 stops. Each pass kills every running cosWatcher process and waits 2 seconds after a kill.
cosWatcher:
                            Dim cosW As String = IsVWatcherAlive()

                            ' A null, empty or "false" answer from IsVWatcherAlive skips the kill
                            ' on that pass.
                            If String.IsNullOrEmpty(cosW) = False AndAlso cosW <> "false" Then

                                Dim processes As Process() = Process.GetProcessesByName("cosWatcher")
                                If (processes IsNot Nothing) AndAlso (processes.Count > 0) Then
                                    For Each process As Process In processes
                                        Killit(process)
                                    Next

                                    Await Task.Delay(2000)
                                End If
                            End If


                            iWait = iWait + 1

                            iWait = iWait + 1

                            If iWait <= 3 Then GoTo cosWatcher

                            ' cosStart.cmd from ExeDir is started through the shell in a visible
                            ' window. It is not waited for.
                            Dim LocalCmdProcess As Process = New Process() With {.StartInfo = New ProcessStartInfo() With {.FileName = Path.Combine(ExeDir, "cosStart.cmd"), .UseShellExecute = True, .RedirectStandardOutput = False, .CreateNoWindow = False}, .EnableRaisingEvents = True}
                            LocalCmdProcess.Start()

                        End If

                    Else

                        WriteError($"CheckConfigVersion: keine Unterschiedliche Anzahl Player in den config.Json gefunden. Cloud Player Anzahl: {newconfig.players.Count.ToString}, lokale Player Anzahl: {ConfigData.players.Count.ToString} --> weiter")
                    End If

                End If

            Catch ex As Exception
                ' Errors are logged and not rethrown. The method still returns downloadit below.
                If String.IsNullOrEmpty(ex.Message) = False Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller("CheckConfigVersion")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                    Else
                        WriteError($"{GetCaller("CheckConfigVersion")}: Fehlermeldung: {ex.Message}")
                    End If
                End If

            End Try
        End Using


        ' downloadit keeps the value it had when an exception hit. A failure after the file was
        ' replaced therefore still returns True.
        Return downloadit

    End Function

    Private Async Function CheckStartSerial() As Task
        Try


            'Seriellen Port checken ob da was ist und gegebenenfalls aufmachen oder schliessen
            If Player.loadurl.ToLower.StartsWith("https://cdpo") = False Then

                If String.IsNullOrEmpty(did) = False Then

                    Using client = GetHTTPClient(), ht As New HttpResponseMessage
                        Dim down As Boolean = False
                        Dim fromCloud As Boolean = False
                        Dim isinitial As Boolean = False

                        Dim sfile As New SerialFile
                        Dim sfExist As Boolean = False
                        ' sfExist needs a file with at least one serial, so an empty file or list
                        ' counts as no local file. Invalid local JSON throws into the outer Catch,
                        ' and no SerComm is added.
                        If File.Exists(serialFile) = True Then
                            Dim JsonString As String = File.ReadAllText(serialFile)
                            If String.IsNullOrEmpty(JsonString) = False Then
                                sfile = JsonConvert.DeserializeObject(Of SerialFile)(JsonString)
                                If sfile IsNot Nothing AndAlso sfile.serials?.Count > 0 Then
                                    sfExist = True
                                End If
                            End If
                        End If

                        Dim url As String = $"{CustomerUrl}/devices/vp/{did}/serial.json"

                        Dim ConfigJSON As String = ""
                        Dim cloudUnreadable As Boolean = False

                        Try
                            ConfigJSON = Await client.GetStringAsync(url).ConfigureAwait(False)
                        Catch ex As Exception
                            ' After any error but a missing file the local serial.json is used but
                            ' not uploaded.
                            cloudUnreadable = Not IsMissingFile(ex)
                        End Try

                        Dim sf As SerialFile = Nothing
                        If String.IsNullOrEmpty(ConfigJSON) = False Then
                            ' A cloud file that is not valid JSON counts as none, so the local
                            ' file is still used.
                            Try
                                sf = JsonConvert.DeserializeObject(Of SerialFile)(ConfigJSON)
                            Catch ex As Exception
                                WriteError($"CheckStartSerial: serial.json der Cloud ist ungültig: {ex.Message}")
                            End Try
                            If sf IsNot Nothing Then
                                ' isinitial records that a usable cloud file was read. Without
                                ' one, only the last branch below runs, and only down and
                                ' cloudUnreadable steer it.
                                isinitial = True
                                If sfExist = True Then
                                    ' Example: local 3 against cloud 2 sets down, so the local
                                    ' file is uploaded and used. Cloud 4 against local 3 sets
                                    ' fromCloud. Equal versions use the local serials without
                                    ' upload.
                                    If sfile.version < sf.version Then
                                        down = False
                                        fromCloud = True
                                    ElseIf sfile.version = sf.version Then
                                        down = False
                                        fromCloud = False
                                    ElseIf sfile.version > sf.version Then
                                        down = True
                                        fromCloud = False
                                    End If
                                Else
                                    down = False
                                    fromCloud = True
                                End If
                            Else
                                down = True
                                fromCloud = False
                            End If
                        Else
                            down = True
                            fromCloud = False
                        End If

                        If isinitial = True Then
                            If down = True Then

                                ' The local file is uploaded before its serials are turned into
                                ' SerComm entries.
                                Await UploadConfig_Serial(sfile)

                                For Each sx As scomm In sfile.serials

                                    Dim sc As New SerComm(sx)
                                    If sc.isInitialized Then
                                        SerCommList.Add(sc)
                                    End If
                                Next

                            Else
                                If fromCloud = True Then

                                    ' These are the same settings as for config.json: nulls kept,
                                    ' indented.
                                    Dim settings As New JsonSerializerSettings() With {
                                        .NullValueHandling = NullValueHandling.Include,
                                        .Formatting = Formatting.Indented
                                    }


                                    ConfigJSON = JsonConvert.SerializeObject(sf, settings)


                                    ' The backup follows the config.json pattern: a timestamped
                                    ' copy, the old .save deleted, the current file moved to
                                    ' .save, then the new content written.
                                    Dim newfile As String = $"{serialFile}_{DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss")}"

                                    If File.Exists(serialFile) = True Then
                                        File.Copy(serialFile, newfile, True)
                                    End If

                                    If File.Exists($"{serialFile}.save") = True Then
                                        File.Delete($"{serialFile}.save")
                                    End If

                                    If File.Exists($"{serialFile}") = True Then
                                        File.Move($"{serialFile}", $"{serialFile}.save")
                                    End If

                                    File.WriteAllText(serialFile, ConfigJSON)

                                    WriteError($"CheckStartSerial: neuere serial.Json in der Cloud gefunden. Cloud Version: {sf.version.ToString}, lokale Version: {sfile.version.ToString} --> downloaded und ersetzt")

                                    ' Only the cloud file's serials are used here, not the local
                                    ' ones.
                                    For Each sx As scomm In sf.serials

                                        Dim sc As New SerComm(sx)
                                        If sc.isInitialized Then
                                            SerCommList.Add(sc)
                                        End If
                                    Next

                                Else
                                    If sfExist = True Then
                                        For Each sx As scomm In sfile.serials

                                            Dim sc As New SerComm(sx)
                                            If sc.isInitialized Then
                                                SerCommList.Add(sc)
                                            End If
                                        Next
                                    Else
                                        SerCommList.Clear()
                                    End If
                                End If
                            End If
                        Else
                            If sfExist = True Then
                                ' Without a usable cloud file, a 404 or invalid cloud JSON lets
                                ' the local file be uploaded. Any other download error only uses
                                ' the file locally.
                                If down = True AndAlso Not cloudUnreadable Then

                                    Await UploadConfig_Serial(sfile)

                                End If

                                For Each sx As scomm In sfile.serials

                                    Dim sc As New SerComm(sx)
                                    If sc.isInitialized Then
                                        SerCommList.Add(sc)
                                    End If
                                Next
                            Else
                                ' With neither a local nor a cloud file, SerCommList is emptied
                                ' instead of being filled.
                                SerCommList.Clear()
                            End If
                        End If

                    End Using
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown, so a failure during setup can leave SerCommList
            ' partly filled.
            If String.IsNullOrEmpty(ex.Message) = False Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("CheckStartSerial")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("CheckStartSerial")}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
    End Function

End Class
