Imports System.IO.Compression

''' <summary>The player's work with its content server, on the cdserver stand-in.</summary>
Public Class ServerTests

    ''' <summary>
    ''' Reads a file from the server under devices/vp/dev1 plus the given parts; the tests treat
    ''' Nothing as not there yet.
    ''' </summary>
    Private Shared Function Cloud(host As PlayerHost, ParamArray parts As String()) As String
        Return host.Server.Data({"devices", "vp", "dev1"}.Concat(parts).ToArray())
    End Function

    ''' <summary>A newer cloud config.json replaces the local one and is read again; screens.json, config.json and hw.json go up.</summary>
    <Fact>
    Public Sub NewerCloudConfigReplacesLocalAndUploadsFollow()
        ' The cloud copy is h.Config with MissingPongCount 7 and version 2 instead of 1, so it
        ' counts as newer than the local config.
        Using host As New PlayerHost(prepare:=Sub(h) h.Server.Put(h.Config(", ""MissingPongCount"":7").Replace("""version"":1", """version"":2"), "devices", "vp", "dev1", "config.json"))
            ' The value 7 shows the downloaded file was read again, not only saved.
            Assert.Equal(7, host.Form.Player.MissingPongCount)
            ' The new value is also on disk, not only in memory.
            Assert.Contains("""MissingPongCount"": 7", File.ReadAllText(PlayerHost.ConfigFile))
            ' The test waits for hw.json and then checks the other two uploads.
            PlayerHost.WaitFor(Function() Cloud(host, "hw.json") IsNot Nothing, "the uploads")
            Assert.Contains("Display 0", Cloud(host, "screens.json"))
            Assert.Contains("""MissingPongCount"": 7", Cloud(host, "config.json"))
        End Using
    End Sub

    ''' <summary>A cloud config of the same version leaves the local one in place.</summary>
    <Fact>
    Public Sub CloudConfigOfSameVersionIsNotTaken()
        Using host As New PlayerHost(prepare:=Sub(h) h.Server.Put(h.Config(", ""MissingPongCount"":7"), "devices", "vp", "dev1", "config.json"))
            ' The value 10, not 7, shows the cloud copy of equal version was ignored.
            Assert.Equal(10, host.Form.Player.MissingPongCount)
        End Using
    End Sub

    <Fact>
    Public Sub ScreenshotButtonStoresJpeg()
        Using host As New PlayerHost()
            ' As in the F10 test, VIDocumentReady is raised by hand on the UI thread first.
            host.UI(Sub() host.Form.VIDocumentReady(Nothing, EventArgs.Empty))
            host.Press(Keys.F10)
            host.UI(Sub() host.Form.ScreenshotB.PerformClick())
            Dim shots As String = Path.Combine(host.Server.DataDir, "screenshots", "dev1")
            PlayerHost.WaitFor(Function() Directory.Exists(shots) AndAlso Directory.GetFiles(shots).Any(), "the screenshot")
            Dim jpeg As Byte() = File.ReadAllBytes(Directory.GetFiles(shots).First())
            ' FF D8 is the JPEG start-of-image marker; the bytes are widened to Short to compare
            ' with the literals.
            Assert.Equal({&HFFS, &HD8S}, jpeg.Take(2).Select(Function(b) CShort(b)).ToArray())
        End Using
    End Sub

    ''' <summary>Errors and page status reach the server's logs.</summary>
    <Fact>
    Public Sub ErrorsAndDeviceStatusReachTheServer()
        Using host As New PlayerHost()
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' An argument that is not an address makes the upload fail; only the start of the
            ' player's message is checked.
            vi2vp.UploadConfigFile("not an address")
            ' If turns a log that does not exist yet into "", so Contains can run while polling.
            PlayerHost.WaitFor(Function() If(host.Server.Data("crashreload", "dev1.log"), "").Contains("keine g"), "the error status")
            ' The logmessage of the JSON is expected in status/dev1.log.
            vi2vp.AddDeviceSatus("{""logmessage"":""VI 3.1""}")
            PlayerHost.WaitFor(Function() If(host.Server.Data("status", "dev1.log"), "").Contains("VI 3.1"), "the device status")
            ' Crash details still waiting in DCR stay there when another status is sent.
            host.Form.DCR.cr_error = "pending crash"
            ' Wait blocks until the send has finished, so the log can be read right after it.
            host.Form.SendStatus2CD(New Vplayer.DCRStatusJSON With {.cr_error = "update done"}).Wait()
            Assert.Contains("update done", host.Server.Data("crashreload", "dev1.log"))
            Assert.Equal("pending crash", host.Form.DCR.cr_error)
        End Using
    End Sub

    ''' <summary>On the CheckScreenTimer tick, item reports of earlier days go up and are deleted; today's stays.</summary>
    <Fact>
    Public Sub EarlierItemReportsAreUploadedAndDeleted()
        ' An item report of an earlier day, named like the daily ones.
        Dim old As String = Path.Combine(PlayerHost.ItemReportPath, "31.01.2026_T.json")
        Dim today As String = Path.Combine(PlayerHost.ItemReportPath, Date.Today.ToString("dd.MM.yyyy") & "_T.json")
        Using host As New PlayerHost(prepare:=Sub(h)
                                                  File.WriteAllText(old, "[1]")
                                                  File.WriteAllText(today, "[2]")
                                              End Sub)
            ' A 200 ms interval makes the tick come soon.
            host.Form.CheckScreenTimer.Interval = 200
            ' The deleted file marks the end of the upload.
            PlayerHost.WaitFor(Function() Not File.Exists(old), "the upload")
            ' The content goes up unchanged under ItemReport in the device folder.
            Assert.Equal("[1]", Cloud(host, "ItemReport", "31.01.2026_T.json"))
            ' Only earlier days go, so today's file stays.
            Assert.True(File.Exists(today))
        End Using
    End Sub

    ''' <summary>UploadConfigFile puts the local config.json into the folder of the given address.</summary>
    <Fact>
    Public Sub UploadConfigFileStoresLocalConfig()
        Using host As New PlayerHost()
            ' The path of the address names the target folder, backup in the device folder.
            host.HostObject("vi2vp").UploadConfigFile("http://demo.signage.test/devices/vp/dev1/backup/config.json")
            PlayerHost.WaitFor(Function() Cloud(host, "backup", "config.json") IsNot Nothing, "the upload")
            ' The upload is the local file's text unchanged.
            Assert.Equal(File.ReadAllText(PlayerHost.ConfigFile), Cloud(host, "backup", "config.json"))
        End Using
    End Sub

    ''' <summary>update.txt names a newer watcher; its zip is extracted, the running watcher replaced and the admins told.</summary>
    <Fact>
    Public Sub WatcherUpdateIsInstalledAndReported()
        ' Declared outside Using so Finally can reach it.
        Dim watcher As Process = Nothing
        Using host As New PlayerHost(prepare:=Sub(h)
                                                  Using zip As New MemoryStream()
                                                      ' leaveOpen True keeps the MemoryStream usable after
                                                      ' the archive is disposed; the archive must be
                                                      ' disposed first so its directory is written before
                                                      ' ToArray.
                                                      Using archive As New ZipArchive(zip, ZipArchiveMode.Create, True)
                                                          Using w As New StreamWriter(archive.CreateEntry("watcher.txt").Open())
                                                              w.Write("new watcher")
                                                          End Using
                                                      End Using
                                                      Directory.CreateDirectory(Path.Combine(h.Server.DataDir, "update"))
                                                      File.WriteAllBytes(Path.Combine(h.Server.DataDir, "update", "watcher.zip"), zip.ToArray())
                                                  End Using
                                                  ' update.txt names coswatcher with a version and the
                                                  ' zip's address.
                                                  h.Server.Put("{""coswatcher"":{""version"":""9.9.9.9"",""url"":""http://demo.signage.test/update/watcher.zip""}}", "update", "update.txt")
                                              End Sub)
            ' A process named cosWatcher stands for the running watcher.
            Dim fake As String = Path.Combine(host.Server.DataDir, "cosWatcher")
            ' A copy of sleep named cosWatcher gives a running process by that name.
            File.Copy("/bin/sleep", fake)
            watcher = Process.Start(fake, "60")
            Try
                ' The late-bound call returns Object, so CType gets the Task; Wait(60000) returns
                ' False on timeout rather than throwing, and the asserts then fail.
                CType(host.HostObject("vi2vp").MakeCosUpdate("http://demo.signage.test/update/update.txt"), Task).Wait(60000)
                Assert.Equal("new watcher", File.ReadAllText(Path.Combine(PlayerHost.ExeDir, "watcher.txt")))
                Assert.True(watcher.HasExited)
                Assert.Contains("cosWatcher Update erfolgreich", host.Server.Data("admins", "messages.log"))
            Finally
                ' ExeDir is shared by every test, so the fake process is killed and the extracted
                ' file removed even after a failed assert.
                If Not watcher.HasExited Then watcher.Kill()
                File.Delete(Path.Combine(PlayerHost.ExeDir, "watcher.txt"))
            End Try
        End Using
    End Sub

    ''' <summary>The start after a player update tells the admins the watcher's result and then drops the status file.</summary>
    <Fact>
    Public Sub NextStartReportsUpdateResultToAdmins()
        ' TrimEnd matters because GetParent of a path ending in a separator returns that same
        ' folder, not its parent.
        Dim status As String = Path.Combine(Directory.GetParent(PlayerHost.ExeDir.TrimEnd(Path.DirectorySeparatorChar)).FullName, "update", "updatevp_status.txt")
        Using host As New PlayerHost(prepare:=Sub(h)
                                                  Directory.CreateDirectory(Path.GetDirectoryName(status))
                                                  ' "true" is the watcher's result that the start
                                                  ' reports as success.
                                                  File.WriteAllText(status, "true")
                                              End Sub)
            Assert.Contains("dev1: cosPlayer Update erfolgreich", host.Server.Data("admins", "messages.log"))
            ' The file is gone after the report.
            Assert.False(File.Exists(status))
        End Using
    End Sub

    ''' <summary>The ActionServer gets the page's arts request, the WebSocket state and the player's IP.</summary>
    <Fact>
    Public Sub ActionServerIsToldStateAndAddress()
        ' The string is extra config text, here turning StartWCFService on.
        Using host As New PlayerHost(", ""StartWCFService"":true")
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' Text after "|" goes to hutharts.txt for dev1 and the call answers "start"; Result
            ' blocks until then.
            Assert.Equal("start", CType(vi2vp.GetHuthArts4VI("dev1|lights=on"), Task(Of String)).Result)
            Assert.Equal("lights=on", host.Server.Data("CPDManagement", "dev1", "hutharts.txt"))
            ' Wait(30000) gives up silently after 30 seconds, and the assert then tells.
            CType(vi2vp.GotDeviceID("dev1"), Task).Wait(30000)
            Assert.Contains("player0", host.Server.Data("CPDManagement", "dev1", "ip.txt"))
            CType(vi2vp.SetVIWSStatusinCP("connected"), Task).Wait(30000)
            Assert.Equal("connected", host.Server.Data("CPDManagement", "dev1", "wsstatus.txt"))
        End Using
    End Sub

    ''' <summary>GetTVID reports the remote-support id; GetMacroString reads the customer's macros; CheckNetAndURLAsync finds a page that answers.</summary>
    <Fact>
    Public Sub TVIDAndMacros()
        ' The macro file sits in InfoData/cospmacros on the server.
        Using host As New PlayerHost(prepare:=Sub(h) h.Server.Put("[{""name"":""login"",""macrotext"":""fill;#user;demo""}]", "InfoData", "cospmacros", "cospmacros.json"))
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' Even with an empty argument, tvid.txt is written to the device folder.
            vi2vp.GetTVID("")
            PlayerHost.WaitFor(Function() Cloud(host, "tvid.txt") IsNot Nothing, "tvid.txt")
            Assert.Contains("File Load Date", Cloud(host, "tvid.txt"))
            ' The macro is found by name and its macrotext returned as is.
            Assert.Equal("fill;#user;demo", CType(vi2vp.GetMacroString("login"), Task(Of String)).Result)
            host.Server.Put("<html></html>", "mis.html")
            ' The result is JSON text with URLReachable true.
            Assert.Contains("""URLReachable"":true", CType(vi2vp.CheckNetAndURLAsync("http://demo.signage.test/mis.html"), Task(Of String)).Result)
        End Using
    End Sub
End Class
