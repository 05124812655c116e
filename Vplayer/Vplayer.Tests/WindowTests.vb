''' <summary>The jobs of the player's window, run on the real VplayerF.</summary>
Public Class WindowTests

    <Fact>
    Public Sub StartsFullScreenOnLoadUrlAndReportsFirstNavigation()
        Using host As New PlayerHost()
            ' host.UI runs the lambda on the UI thread and returns its value; the title is player0
            ' followed by the player, environment and browser versions.
            Assert.Equal("player0: cosPlayer: 1.0.0.0, Environment: x64, Chromium: 0.0.0.0 stand-in", host.UI(Function() host.Form.Text))
            ' The start URL carries deviceid=dev1 as its query.
            Assert.Equal("http://demo.signage.test/mis.html?deviceid=dev1", host.UI(Function() host.Form.chromeBrowser.Source.AbsoluteUri))
            ' No border means full screen.
            Assert.Equal(FormBorderStyle.None, host.UI(Function() host.Form.FormBorderStyle))
            Assert.True(File.Exists(Path.Combine(PlayerHost.ExeDir, "screens.json")))
            ' The first navigation is reported to crashreload/dev1.log as cr_started.
            PlayerHost.WaitFor(Function() host.Server.Data("crashreload", "dev1.log") IsNot Nothing, "the status report")
            Assert.Contains("cr_started", host.Server.Data("crashreload", "dev1.log"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutConfigStartsOnCdpoUrl()
        Using host As New PlayerHost(withConfig:=False)
            ' Without config.json the start page is initdevice.html on the local server's port,
            ' and no device id is set.
            Assert.Equal($"http://127.0.0.1:{host.Server.Port}/initdevice.html", host.UI(Function() host.Form.chromeBrowser.Source.AbsoluteUri))
            Assert.True(String.IsNullOrEmpty(host.Form.did))
        End Using
    End Sub

    <Fact>
    Public Sub F10TogglesDeveloperMode()
        Using host As New PlayerHost()
            ' VIDocumentReady comes first; the test then expects F10 to show ButtonP with a
            ' sizable border and a second F10 to undo both.
            host.UI(Sub() host.Form.VIDocumentReady(Nothing, EventArgs.Empty))
            host.Press(Keys.F10)
            Assert.True(host.UI(Function() host.Form.ButtonP.Visible))
            Assert.Equal(FormBorderStyle.Sizable, host.UI(Function() host.Form.FormBorderStyle))
            host.Press(Keys.F10)
            Assert.False(host.UI(Function() host.Form.ButtonP.Visible))
            Assert.Equal(FormBorderStyle.None, host.UI(Function() host.Form.FormBorderStyle))
        End Using
    End Sub

    <Fact>
    Public Sub GoLoadsTypedUrlAndF9ReloadsStartPage()
        Using host As New PlayerHost()
            host.UI(Sub() host.Form.VIDocumentReady(Nothing, EventArgs.Empty))
            host.Press(Keys.F10)
            ' Both steps run on the UI thread, where the form's controls must be touched.
            host.UI(Sub()
                        host.Form.URLTB.Text = "http://demo.signage.test/other.html"
                        host.Form.GoURLB.PerformClick()
                    End Sub)
            ' Navigation is asynchronous, so the address is polled.
            PlayerHost.WaitFor(Function() host.UI(Function() host.Form.chromeBrowser.Source.AbsoluteUri) = "http://demo.signage.test/other.html", "the typed URL")
            host.Press(Keys.F9)
            ' F9 returns to the start page, deviceid included.
            PlayerHost.WaitFor(Function() host.UI(Function() host.Form.chromeBrowser.Source.AbsoluteUri) = "http://demo.signage.test/mis.html?deviceid=dev1", "the start page")
        End Using
    End Sub

    <Fact>
    Public Sub F11ExitsWithoutPasswordFile()
        Using host As New PlayerHost()
            ' Without password.txt, F11 closes the player at once.
            host.Press(Keys.F11)
            PlayerHost.WaitFor(Function() host.Form.IsDisposed, "the player to close")
        End Using
    End Sub

    ''' <summary>With password.txt, the prompt opens in its text box; a wrong or empty entry refuses F10 and F11; the right one allows them.</summary>
    <Fact>
    Public Sub PasswordFileGuardsExitAndDeveloperMode()
        ' password.txt holds the password the prompt expects.
        Using host As New PlayerHost(prepare:=Sub(h) File.WriteAllText(Path.Combine(PlayerHost.ExeDir, "password.txt"), "secret"))
            ' A wrong entry and an empty entry both go through the loop.
            For Each entry In {"nope", ""}
                Dim prompt As Form = host.PressForDialog(Keys.F11)
                Assert.IsType(Of Vplayer.PasswordForm)(prompt)
                ' Focus starts in the text box, so the password can be typed right away.
                Assert.IsType(Of TextBox)(host.UI(Function() prompt.ActiveControl))
                host.UI(Sub() prompt.Controls.OfType(Of TextBox).Single().Text = entry)
                ' After the prompt closes with a refused entry, the player is still open.
                PlayerHost.CloseDialog(prompt)
                PlayerHost.WaitFor(Function() prompt.IsDisposed, "the prompt to close")
                Assert.False(host.Form.IsDisposed)
            Next
            Dim cancelled As Form = host.PressForDialog(Keys.F10)
            ' Cancel on the F10 prompt leaves developer mode off.
            PlayerHost.CloseDialog(cancelled, DialogResult.Cancel)
            PlayerHost.WaitFor(Function() cancelled.IsDisposed, "the prompt to close")
            Assert.False(host.UI(Function() host.Form.ButtonP.Visible))
            Dim right As Form = host.PressForDialog(Keys.F11)
            ' The right entry lets F11 close the player.
            host.UI(Sub() right.Controls.OfType(Of TextBox).Single().Text = "secret")
            PlayerHost.CloseDialog(right)
            PlayerHost.WaitFor(Function() host.Form.IsDisposed, "the player to close")
        End Using
    End Sub

    <Fact>
    Public Sub StartAfterClearCacheDeletesTheCache()
        ' The cache sits in player0/Cache next to the exe folder; TrimEnd makes GetParent return
        ' the real parent.
        Dim cacheFile As String = Path.Combine(Directory.GetParent(PlayerHost.ExeDir.TrimEnd(Path.DirectorySeparatorChar)).FullName, "player0", "Cache", "old.bin")
        Using host As New PlayerHost(prepare:=Sub(h)
                                                  ' The empty clearcache.txt is the marker.
                                                  File.WriteAllText(Path.Combine(PlayerHost.ExeDir, "clearcache.txt"), "")
                                                  Directory.CreateDirectory(Path.GetDirectoryName(cacheFile))
                                                  File.WriteAllText(cacheFile, "x")
                                              End Sub)
            ' The start deleted the cache file and removed the marker.
            Assert.False(File.Exists(cacheFile))
            Assert.False(File.Exists(Path.Combine(PlayerHost.ExeDir, "clearcache.txt")))
        End Using
    End Sub

    ''' <summary>StopCEF, as the restart and the update await it from any thread, returns once the browser is gone.</summary>
    <Fact>
    Public Sub StopCEFFromAnotherThreadEndsWithTheBrowserGone()
        Using host As New PlayerHost()
            ' Called from the test thread, not the UI thread; Wait returns when the browser is
            ' gone.
            host.Form.StopCEF().Wait()
            ' chromeBrowser is read on the UI thread and must be Nothing.
            Assert.Null(host.UI(Function() host.Form.chromeBrowser))
        End Using
    End Sub

    ''' <summary>A debug log that cannot be written leaves errors going to the error log.</summary>
    <Fact>
    Public Sub UnwritableDebugLogLeavesTheErrorLog()
        Using host As New PlayerHost()
            ' A folder with the debug log's name makes writing that log fail.
            Directory.CreateDirectory(Path.Combine(host.Form.Player.MISErrorPath, Date.Today.ToString("yyyy-MM-dd") & "_debugInfo.txt"))
            host.Form.WriteDebugInfo = True
            ' The error still reaches the error log.
            host.Form.WriteError("debug log test")
            Assert.Contains("debug log test", host.ErrorLog())
        End Using
    End Sub

    <Fact>
    Public Sub F1AndF6ShowTheirDialogs()
        Using host As New PlayerHost()
            Dim help As Form = host.PressForDialog(Keys.F1)
            ' F1 opens the key help, whose text includes "F11: Exit".
            Assert.Equal("ShortKey Belegung", help.Text)
            Assert.Contains("F11: Exit", PlayerHost.MessageText(help))
            PlayerHost.CloseDialog(help)
            ' The help may be hidden rather than disposed, so either ends the wait.
            PlayerHost.WaitFor(Function() help.IsDisposed OrElse Not help.Visible, "the help to close")
            Dim ports As Form = host.PressForDialog(Keys.F6)
            ' F6 lists the COM ports in a dialog titled "Com Ports: ".
            Assert.Equal("Com Ports: ", ports.Text)
            PlayerHost.CloseDialog(ports)
        End Using
    End Sub

    ''' <summary>ReadConfigFile: the device name is read up to the next parameter; entries of clas are trimmed.</summary>
    <Fact>
    Public Sub ConfigDeviceNameAndTrimmedArguments()
        ' The clas entry has spaces around parameter and value, and deviceid=dev1 becomes
        ' devicename=screen1&cursor=true in the start URL.
        Using host As New PlayerHost(prepare:=Sub(h) File.WriteAllText(PlayerHost.ConfigFile, h.Config(", ""clas"":[{""parameter"":"" --lang "",""value"":"" de ""}]").Replace("deviceid=dev1", "devicename=screen1&cursor=true")))
            ' The name ends at "&", so cursor=true is not part of it.
            Assert.Equal("screen1", host.Form.Devicename)
            ' No deviceid in the URL leaves did empty.
            Assert.True(String.IsNullOrEmpty(host.Form.did))
            Dim lang = host.Form.Player.clas.Single()
            ' Both values come back trimmed.
            Assert.Equal("--lang", lang.parameter)
            Assert.Equal("de", lang.value)
        End Using
    End Sub
End Class
