''' <summary>
''' Runs the built cosWatcher.exe under Mono in a temporary installation: bin\ holds the exe, its
''' parent holds update\ and cosWatcher\Error\ as the watcher lays them out.
''' </summary>
Public Class WatcherTests
    Implements IDisposable

    ''' <summary>
    ''' Each test class instance gets its own folder under the temp path. "N" formats the Guid as 32
    ''' hex digits without hyphens.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "cosw_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly BinDir As String
    Private ReadOnly UpdateDir As String

    ''' <summary>
    ''' Only the exe and its config are copied into bin. UpdateDir is not created here, so a test
    ''' can check whether the watcher created it.
    ''' </summary>
    Public Sub New()
        BinDir = Path.Combine(Root, "bin")
        UpdateDir = Path.Combine(Root, "update")
        Directory.CreateDirectory(BinDir)
        For Each installed In {"cosWatcher.exe", "cosWatcher.exe.config"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, installed), Path.Combine(BinDir, installed))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The whole temporary tree is removed, and a failure to delete it does not fail the
            ' test.
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub

    ''' <summary>A port on 127.0.0.1 where nothing listens.</summary>
    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port. Stopping the listener leaves that port with
        ' nothing listening.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Function RunWatcher(ParamArray args As String()) As String
        ' Every argument is wrapped in double quotes so paths with spaces stay single arguments.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(BinDir, "cosWatcher.exe") & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardInput = True
        psi.WorkingDirectory = BinDir
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Writing one character and closing stdin means a console read by the watcher gets
            ' input or end-of-stream instead of blocking the test.
            p.StandardInput.Write("x")
            p.StandardInput.Close()
            ' Standard output is read to the end before WaitForExit so a full output pipe cannot
            ' stall the child process.
            Dim output As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(60000), "cosWatcher did not end")
            Return output
        End Using
    End Function

    ''' <summary>A player that records its arguments in started.txt beside itself.</summary>
    Private Function FakePlayer() As String
        Dim player As String = Path.Combine(Root, "player.sh")
        ' Each start of the player appends one line with its arguments, so the number of lines in
        ' started.txt counts the starts.
        File.WriteAllText(player, "#!/bin/sh" & vbLf & "echo ""$@"" >> """ & Path.Combine(Root, "started.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & player & """").WaitForExit()
        Return player
    End Function

    Private Function StartOnce(Optional players As String = "p1,p2") As String
        ' The arguments are the player, the comma-separated names, "0", "false", "none", a host
        ' with a free port so no server answers, and a config path.
        Return RunWatcher(FakePlayer(), players, "0", "false", "none", "127.0.0.1:" & FreePort(), Path.Combine(Root, "config.json"))
    End Function

    ''' <summary>
    ''' Every staged file contains "new " plus its relative name, which lets tests tell copied files
    ''' from old ones. The marker holds the given time as text.
    ''' </summary>
    Private Sub StageUpdate(marker As Date, ParamArray files As String())
        Directory.CreateDirectory(Path.Combine(UpdateDir, "cosplayer"))
        For Each f In files
            Dim target As String = Path.Combine(UpdateDir, "cosplayer", f)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.WriteAllText(target, "new " & f)
        Next
        File.WriteAllText(Path.Combine(UpdateDir, "updatevp.txt"), marker.ToString())
    End Sub

    <Fact>
    Public Sub FewerThanSixArgumentsPrintsUsage()
        Dim output As String = RunWatcher("a", "b", "c")
        Assert.Contains("6 Eingabeparameter werden benötigt.", output)
        Assert.Contains("8.: (optional)", output)
        ' With too few arguments the watcher only prints usage and never creates the update
        ' folder.
        Assert.False(Directory.Exists(UpdateDir))
    End Sub

    ''' <summary>An argument that cannot be read ends the watcher with its message and starts no player.</summary>
    <Fact>
    Public Sub UnreadableSecondsEndTheWatcher()
        ' "often" sits where a number is expected. Only six arguments are passed, so no config
        ' path is given.
        Dim output As String = RunWatcher(FakePlayer(), "p1", "often", "false", "none", "127.0.0.1:" & FreePort())
        Assert.Contains("Fehler in den Eingabeparametern", output)
        Assert.False(File.Exists(Path.Combine(Root, "started.txt")))
    End Sub

    <Fact>
    Public Sub StartsOnePlayerPerNameWithConfigArgument()
        ' The empty name between the commas must not start a player, so two starts are expected.
        StartOnce("p1,,p2")
        Dim started As String() = File.ReadAllLines(Path.Combine(Root, "started.txt"))
        Dim config As String = Path.Combine(Root, "config.json")
        Assert.Equal(2, started.Length)
        Assert.Contains($"p1 {config}", started)
        Assert.Contains($"p2 {config}", started)
    End Sub

    ''' <summary>The clock comes from the cd host's GetDateTime and is set through SetSystemTime before the players start.</summary>
    <Fact>
    Public Sub SetsTheClockFromTheCdHost()
        Dim port As Integer = FreePort()
        Dim data As String = Path.Combine(Root, "cd")
        Directory.CreateDirectory(data)
        ' The server's first output line is taken as the sign that it is ready, and only then is
        ' the watcher run against its port.
        Using server As Process = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cdserver.exe")}"" {port} ""{data}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                server.StandardOutput.ReadLine()
                Dim output As String = RunWatcher(FakePlayer(), "p1", "0", "false", "none", "127.0.0.1:" & port, Path.Combine(Root, "config.json"))
                Assert.Contains("SetSystemTime: Setze Datum/Zeit am Player", output)
                Assert.DoesNotContain("SetSystemTime hat false", output)
                ' The time message must appear before the first player's start message.
                Assert.True(output.IndexOf("Setze Datum/Zeit") < output.IndexOf("cosPlayer p1 gestartet"))
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>A window counts as top-most once it is the one brought to the front.</summary>
    <Fact>
    Public Sub IsTopMostAfterMakeTopMost()
        ' The watcher assembly is loaded in-process and its Shared methods are called by
        ' reflection.
        Dim watcher As Type = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cosWatcher.exe")).GetType("Vwatcher.Module1")
        Dim isTopMost = Function(h As Integer) CBool(watcher.GetMethod("IsTopMost").Invoke(Nothing, {New IntPtr(h)}))
        watcher.GetMethod("MakeTopMost").Invoke(Nothing, {New IntPtr(4711)})
        Assert.True(isTopMost(4711))
        Assert.False(isTopMost(4712))
        Assert.False(isTopMost(0))
    End Sub

    <Fact>
    Public Sub StagedUpdateIsCopiedIntoExeFolder()
        File.WriteAllText(Path.Combine(BinDir, "cosPlayer.exe"), "old")
        ' The nested path checks that subfolders are created inside the exe folder.
        StageUpdate(Date.Now, "cosPlayer.exe", Path.Combine("sub", "lib.dll"))
        StartOnce()
        Assert.Equal("new cosPlayer.exe", File.ReadAllText(Path.Combine(BinDir, "cosPlayer.exe")))
        Assert.Equal("new " & Path.Combine("sub", "lib.dll"), File.ReadAllText(Path.Combine(BinDir, "sub", "lib.dll")))
        Assert.Equal("true", File.ReadAllText(Path.Combine(UpdateDir, "updatevp_status.txt")))
        Assert.False(File.Exists(Path.Combine(UpdateDir, "updatevp.txt")))
        Assert.False(Directory.Exists(Path.Combine(UpdateDir, "cosplayer")))
        ' After a successful install, no "_save" backups remain anywhere under bin.
        Assert.Empty(Directory.GetFiles(BinDir, "*_save", SearchOption.AllDirectories))
        Assert.True(File.Exists(Path.Combine(Root, "started.txt")))
    End Sub

    <Fact>
    Public Sub StaleMarkerIsDeletedAndInstallsNothing()
        ' A marker 16 minutes old is treated as stale. Nothing is copied, the marker is removed
        ' and no status file is written.
        StageUpdate(Date.Now.AddMinutes(-16), "cosPlayer.exe")
        StartOnce()
        Assert.False(File.Exists(Path.Combine(BinDir, "cosPlayer.exe")))
        Assert.False(File.Exists(Path.Combine(UpdateDir, "updatevp.txt")))
        Assert.False(File.Exists(Path.Combine(UpdateDir, "updatevp_status.txt")))
    End Sub

    <Fact>
    Public Sub FailedCopyIsRolledBack()
        File.WriteAllText(Path.Combine(BinDir, "a.txt"), "old")
        ' A folder (holding a file of that name) where the update puts b.txt makes that copy fail.
        Directory.CreateDirectory(Path.Combine(BinDir, "b.txt"))
        File.WriteAllText(Path.Combine(BinDir, "b.txt", "b.txt"), "")
        ' a.txt is copied and b.txt fails, so a.txt must be rolled back to "old" and the status
        ' must not read "true".
        StageUpdate(Date.Now, "a.txt", "b.txt")
        StartOnce()
        Assert.Equal("old", File.ReadAllText(Path.Combine(BinDir, "a.txt")))
        Assert.Empty(Directory.GetFiles(BinDir, "*_save", SearchOption.AllDirectories))
        Assert.NotEqual("true", File.ReadAllText(Path.Combine(UpdateDir, "updatevp_status.txt")))
    End Sub

    <Fact>
    Public Sub ErrorLogIsWrittenAndKeptAtFiftyFiles()
        Dim errorDir As String = Path.Combine(Root, "cosWatcher", "Error")
        Directory.CreateDirectory(errorDir)
        For i As Integer = 1 To 50
            Dim old As String = Path.Combine(errorDir, $"old{i}.txt")
            File.WriteAllText(old, "")
            ' The files get last-write times of 99 down to 50 days ago, so old1.txt is the oldest.
            ' Today's log makes 51 files, and the oldest is expected to go.
            File.SetLastWriteTime(old, Date.Now.AddDays(-100 + i))
        Next
        StartOnce()
        Dim today As String = Path.Combine(errorDir, Date.Today.ToString("yyyy-MM-dd") & ".txt")
        Assert.Contains("gestartet", File.ReadAllText(today))
        Assert.False(File.Exists(Path.Combine(errorDir, "old1.txt")))
        Assert.True(Directory.GetFiles(errorDir, "*.txt").Length < 51)
    End Sub
End Class
