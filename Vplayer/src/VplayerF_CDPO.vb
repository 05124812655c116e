Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Public Class VplayerF
  Inherits Form

#Region "CDPO Init + logger"

  ''' <summary>
  ''' The domain is parsed only to derive CustomerUrl and CDUrl. Every server request below is built
  ''' from the raw domain string.
  ''' </summary>
  Public Async Function cdpoInitDone(ByVal domain As String, ByVal did As String, ByVal dname As String, ByVal password As String) As Task

    Dim content As String
    Dim remotePath As String

    Using client As HttpClient = GetHTTPClient()
      Using response As New HttpResponseMessage
        Dim QuitApp As Boolean = False

        Try

          Dim _JsonSerializerSettings As New JsonSerializerSettings
          _JsonSerializerSettings.NullValueHandling = NullValueHandling.Include
          _JsonSerializerSettings.Formatting = Formatting.Indented

          Dim parsedUri As Uri = Nothing

          ' initialze the CustomerUrl globally
          If Uri.TryCreate(domain, UriKind.Absolute, parsedUri) Then
            Dim baseDomain As String = parsedUri.DnsSafeHost.Substring(parsedUri.DnsSafeHost.IndexOf(".") + 1)
            Dim hostname As String = Split(parsedUri.Host, ".")(0)  ' Hostname (oder Blocknummer des Kunden)
            Dim protocol As String = parsedUri.Scheme & "://"
            CustomerUrl = String.Format("{0}{1}.{2}", protocol, hostname, baseDomain)
            CDUrl = String.Format("{0}{1}.{2}", protocol, CDHost, baseDomain)
          End If

          Dim configUrl As String = String.Format("{0}/devices/vp/{1}/config.json", domain, did)

          content = ""
          Dim configUnreadable As Boolean = False
          ' The server config is fetched only when config management is on. Otherwise content
          ' stays empty and the default branch below is taken.
          If Player.enableConfigManagement Then
            Try
              content = Await client.GetStringAsync(configUrl).ConfigureAwait(False)
            Catch ex As Exception
              ' After any error but a missing file the server's config is not overwritten below.
              configUnreadable = Not IsMissingFile(ex)
            End Try

          End If
          Dim resultit As String = ""

          Dim defaultConfig As Boolean = True

          If Not String.IsNullOrEmpty(content) Then
            Dim sconfig As ConfigData = JsonConvert.DeserializeObject(Of ConfigData)(content)
            If sconfig IsNot Nothing Then
              ' The server file replaces the local config only when it lists at least one player
              ' and at least one display. Any other content, including JSON that deserializes to
              ' Nothing, falls through to the default branch.
              If sconfig.players.Count > 0 AndAlso sconfig.displays.Count > 0 Then
                ' only set defaultConfig false if we actualy found some players and displays, that enableses us to start with the user foreseen configs
                defaultConfig = False
              End If
            End If
          End If

          ' The existing ConfigFile is kept twice: once as a timestamped copy and once renamed to
          ' ".save". The Catch below can move the ".save" file back.
          If Not defaultConfig Then
            ' Server File corresponds to local file structure --> allright --> Save the new config locally to the current config
            If File.Exists(ConfigFile) Then
              ' The copy's name is ConfigFile, an underscore and the current local time to the
              ' second, so each run adds a file rather than replacing one.
              Dim uploadfile As String = String.Format("{0}_{1}", ConfigFile, DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss"))
              File.Copy(ConfigFile, uploadfile, True)
              If File.Exists(ConfigFile & ".save") Then
                File.Delete(ConfigFile & ".save")
                ' kein logging hier im Fehlerfall, keine Trace und Logverzeichnisse hier verfügbar
              End If
              ' File.Move throws if the target exists, which is why an older ".save" is deleted
              ' first.
              File.Move(ConfigFile, ConfigFile & ".save")
            End If
            Try
              ' This replaces the shared ConfigData with the server's version before it is written
              ' to ConfigFile.
              ConfigData = JsonConvert.DeserializeObject(Of ConfigData)(content)
              TrimPlayerCLA(ConfigData)
              ' Do not replicate these values in loadp process, set somewhere else probably
              For Each p As player In ConfigData.players
                p.MISErrorPath = ""
                p.BCachePath = ""
                p.BLogPath = ""
              Next
              ' More than one player sets QuitApp, which later leads to the cosStart.cmd restart
              ' path instead of ClearCache.
              If ConfigData.players.Count > 1 Then QuitApp = True
              TrimPlayerCLA(ConfigData)
              content = JsonConvert.SerializeObject(ConfigData, _JsonSerializerSettings)
              File.WriteAllText(ConfigFile, content)
              resultit = "cdpoInitDone: Download ConfigFile erfolgreich"
            Catch ex As Exception
              ' wenn Fehler auftritt, alte ConfigFile wiederherstellen
              WriteError("cdpoInitDone: Fehler beim Schreiben des neuen Config Files --> Original Zustand wird wieder hergestellt (wenn vorhanden), Fehlermeldung: " & ex.Message)
              ' Restore happens only if both files exist. If writing failed before ConfigFile was
              ' created, the ".save" file stays as it is. In this Catch resultit stays empty.
              If File.Exists(ConfigFile & ".save") AndAlso File.Exists(ConfigFile) Then
                File.Delete(ConfigFile)
                File.Move(ConfigFile & ".save", ConfigFile)
              End If
            End Try

          Else
            ' default config currently ...
            Dim loadurl As String = ""
            ' The password is URL-escaped and added as devicepwd only when it is non-empty.
            If String.IsNullOrEmpty(password) Then
              loadurl = String.Format("{0}/mis.html?deviceid={1}", domain, did)
            Else
              loadurl = String.Format("{0}/mis.html?deviceid={1}&devicepwd={2}", domain, did, Uri.EscapeDataString(password))
            End If
            ' ändern, aber nur für den ersten SPieler
            Player.loadurl = loadurl
            Player.MISErrorPath = ""
            Player.BCachePath = ""
            Player.BLogPath = ""

            ' bite fake die version für den ersten Durchlauf, damit safe wird ....
            ConfigData.version = 1
            ' und trimme die values
            TrimPlayerCLA(ConfigData)
            ' The current in-memory ConfigData, now with version 1 and the new loadurl, is what
            ' gets written and then uploaded.
            content = JsonConvert.SerializeObject(ConfigData, _JsonSerializerSettings)
            If File.Exists(ConfigFile) Then
              Dim uploadfile As String = String.Format("{0}_{1}", ConfigFile, DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss"))
              File.Copy(ConfigFile, uploadfile, True)
              If File.Exists(ConfigFile & ".save") Then
                File.Delete(ConfigFile & ".save")
              End If
              File.Move(ConfigFile, ConfigFile & ".save")
            End If
            Try
              File.WriteAllText(ConfigFile, content)
              ' Upload the new ConfigFile to the server
              If Player.enableConfigManagement AndAlso Not configUnreadable Then
                ' Upload is skipped when fetching failed for any reason other than a missing file,
                ' so a server config that could not be read is not replaced.
                Await ManageConfigFile("upload", configUrl, "false", "false")
              End If
              resultit = "cdpoInitDone: Neues Config File erfolgreich"

            Catch ex As Exception
              If File.Exists(ConfigFile & ".save") AndAlso File.Exists(ConfigFile) Then
                File.Delete(ConfigFile)
                File.Move(ConfigFile & ".save", ConfigFile)
              End If
              resultit = "cdpoInitDone: Fehler beim Schreiben oder Hochladen des neuen Config Files, Fehlermeldung: " & ex.Message
            End Try
          End If

          ' The result message is logged in every branch, including the empty one left by the
          ' first branch's Catch.
          WriteError(resultit)

          ' cosStart.txt is fetched like the config. A non-empty body is written to CMDFile
          ' unchanged. Otherwise CMDFile is rebuilt from ConfigData.players, which by now holds
          ' either the server's players or the default one.
          remotePath = String.Format("{0}/devices/vp/{1}/cosStart.txt", domain, did)
          Dim cmdContent As String = ""
          If Player.enableConfigManagement Then
            Try
              cmdContent = Await client.GetStringAsync(remotePath).ConfigureAwait(False)
            Catch ex As Exception
              ' kein logging hier im Fehlerfall, keine Trace und Logverzeichnisse hier verfügbar
            End Try
          End If


          If Not String.IsNullOrEmpty(cmdContent) Then
            File.WriteAllText(CMDFile, cmdContent)
            WriteError("cdpoInitDone: Download CMD File erfolgreich")
          Else
            ' build the local "recovery" cmd file
            Dim content2 As String = BuildCMDString(ExeDir, ConfigData.players)
            File.WriteAllText(CMDFile, content2)
            WriteError("cdpoInitDone: lokales CMD File erfolgreich erstellt/geändert")
          End If

          If QuitApp Then
            ' Check if clear Cache was necessary and place file in Exe Dir for the restart ...
            Try
              ' clearcache.txt is an empty marker file left in ExeDir for the restarted process.
              If Not System.IO.File.Exists(System.IO.Path.Combine(ExeDir, "clearcache.txt")) Then
                IO.File.Create(System.IO.Path.Combine(ExeDir, "clearcache.txt")).Close()
              End If
            Catch ex As Exception
              WriteError($"cdpoInitDone: Fehler beim Erstellen der clearcache.txt, Fehlermeldung: {ex.Message}")
            End Try

            Dim cnt As Integer = 0

            ' cnt rises by two each pass, so the body runs twice (cnt 2, then 4 > 3). A watcher
            ' that still reports alive on the first pass gets a second kill attempt.
            Do
              ' Kill VWatcher (if alive  - will be restarted by the cosStart.cmd again) ...
              Dim vwstate As String = IsVWatcherAlive()
              ' An empty state or "false" counts as not running. Any other value kills every
              ' process named cosWatcher and then waits two seconds.
              If Not String.IsNullOrEmpty(vwstate) AndAlso Not (vwstate = "false") Then
                Dim procs() As Process = System.Diagnostics.Process.GetProcessesByName("cosWatcher")
                If Not procs Is Nothing Then
                  If procs.Count > 0 Then
                    For Each p As Process In procs
                      Killit(p)
                    Next
                    Await Task.Delay(2000)
                  End If
                End If
              End If

              cnt += 1
              ' wait a while
              cnt += 1
            Loop Until cnt > 3

            ' cosStart.cmd is started through the shell in its own window. The Process object is
            ' disposed at once without waiting, and the script itself is left running.
            Dim p_item As New Process()
            p_item.StartInfo.FileName = Path.Combine(ExeDir, "cosStart.cmd")
            p_item.StartInfo.UseShellExecute = True
            p_item.StartInfo.RedirectStandardOutput = False
            p_item.StartInfo.CreateNoWindow = False
            p_item.EnableRaisingEvents = True
            p_item.Start()
            p_item.Dispose()

          Else

            ClearCache("cdpoInitDone: kein Restart CMD --> nur cosPlayer Restart")
          End If

        Catch ex As Exception
          ' The log takes the innermost message from at most two levels of InnerException, next to
          ' the outer message.
          If Not String.IsNullOrEmpty(ex.Message) Then
            If ex.InnerException IsNot Nothing Then
              WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("cdpoInitDone")))
            Else
              WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("cdpoInitDone")))
            End If
          End If

        End Try

      End Using
    End Using

  End Function

#End Region

End Class
