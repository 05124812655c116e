''' <summary>The jobs of the player's window, run on the real VplayerF.</summary>
Public Class WindowTests

    <Fact>
    Public Sub P1_StartsOnLoadUrlAndReportsFirstNavigation()
        Using host As New PlayerHost()
            Assert.Equal("player0: cosPlayer: 1.0.0.0, Environment: x64, Chromium: 0.0.0.0 stand-in", host.UI(Function() host.Form.Text))
            Assert.Equal("http://demo.signage.test/mis.html?deviceid=dev1", host.UI(Function() host.Form.chromeBrowser.Source.AbsoluteUri))
            Assert.Equal(FormBorderStyle.None, host.UI(Function() host.Form.FormBorderStyle))
            PlayerHost.WaitFor(Function() host.Server.Data("crashreload", "dev1.log") IsNot Nothing, "the status report")
            Assert.Contains("cr_started", host.Server.Data("crashreload", "dev1.log"))
        End Using
    End Sub

    <Fact>
    Public Sub P2_F10TogglesDeveloperMode()
        Using host As New PlayerHost()
            host.UI(Sub() host.Form.SetActicate("true"))
            host.Press(Keys.F10)
            Assert.True(host.UI(Function() host.Form.ButtonP.Visible))
            Assert.Equal(FormBorderStyle.Sizable, host.UI(Function() host.Form.FormBorderStyle))
            host.Press(Keys.F10)
            Assert.False(host.UI(Function() host.Form.ButtonP.Visible))
        End Using
    End Sub
End Class
