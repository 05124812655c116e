Imports Microsoft.Web.WebView2.Core

''' <summary>What page scripts do through the host object vi2vp that the player registers.</summary>
Public Class PageTests

    Private Shared Function Entry(host As PlayerHost, id As String) As Vplayer.data4url
        ' Looks an entry up by id on the UI thread. Popup entries are found by their url, because
        ' their id is that url.
        Return host.UI(Function() host.Form.B4UrlList.Find(Function(d) d.id = id))
    End Function

    ''' <summary>Raises the browser's NewWindowRequested as a click on a link to uri in a page at source would.</summary>
    Private Shared Sub OpenWindow(host As PlayerHost, opener As Vplayer.data4url, uri As String)
        ' The event args have no public constructor, so one is created non-publicly and its _Uri
        ' and the source frame's _Source are set by reflection. Then the delegate behind
        ' NewWindowRequested on the opener's CoreWebView2 is invoked on the UI thread, so the
        ' player's own handler runs. The opener must already have a handler attached.
        Dim args = CType(Activator.CreateInstance(GetType(CoreWebView2NewWindowRequestedEventArgs), True), CoreWebView2NewWindowRequestedEventArgs)
        GetType(CoreWebView2NewWindowRequestedEventArgs).GetField("_Uri", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(args, uri)
        GetType(CoreWebView2FrameInfo).GetField("_Source", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(args.OriginalSourceFrameInfo, opener.url)
        Dim handlers = CType(GetType(CoreWebView2).GetField("NewWindowRequestedEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(opener.b4url.CoreWebView2), [Delegate])
        host.UI(Sub() handlers.DynamicInvoke(opener.b4url.CoreWebView2, args))
    End Sub

    ''' <summary>No escalation while the page answers the ping; F5 once it stops.</summary>
    <Fact>
    Public Sub AliveWatchdogReloadsWhenThePageStopsAnswering()
        Using host As New PlayerHost(", ""MissingPongCount"":5")
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' A 200 ms tick lets the five allowed missed answers run out well within the 30-second
            ' wait. Pongs every 100 ms, twice per tick, keep F5C at 0 while they last.
            host.Form.AliveTimer.Interval = 200
            host.UI(Sub() host.Form.StartStopAliveQueue("start"))
            For i As Integer = 1 To 15
                vi2vp.Pong()
                Thread.Sleep(100)
            Next
            Assert.Equal(0, host.Form.F5C)
            ' HasIsAlive shows the page's answers were registered rather than simply ignored.
            Assert.True(host.Form.HasIsAlive)
            PlayerHost.WaitFor(Function() host.Form.F5C = 1, "the reload")
            host.UI(Sub() host.Form.StartStopAliveQueue("stop"))
            ' If turns a log the server has not written yet into an empty string, so Contains can
            ' be retried until the status arrives.
            PlayerHost.WaitFor(Function() If(host.Server.Data("crashreload", "dev1.log"), "").Contains("F5"), "the status")
        End Using
    End Sub

    ''' <summary>A window placed by percentages; a link it opens becomes a popup entry of its own that StopPopup4ID and its close button remove; the opener's button then closes the opener.</summary>
    <Fact>
    Public Sub EmbeddedWindowAndItsPopups()
        Using host As New PlayerHost()
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' Position and size are percentages of the displays' area. On a 1024x768 area, y 25
            ' gives Top CInt(768*25/100) = 192 and width 50 gives 512. usecloseiconwithoutback
            ' gives the window the close button used below.
            vi2vp.StartChrome4URL("{""id"":""w1"",""url"":""http://demo.signage.test/w1.html"",""x"":10,""y"":25,""width"":50,""height"":50,""macrotext"":""usecloseiconwithoutback""}")
            PlayerHost.WaitFor(Function() Entry(host, "w1") IsNot Nothing AndAlso Entry(host, "w1").FrameLoaded, "the window")
            Dim w1 As Vplayer.data4url = Entry(host, "w1")
            Assert.Equal("w1", w1.MainBID)
            Assert.Equal(CInt(host.Form.DisplaysHeight * 25 / 100), host.UI(Function() w1.b4url.Top))
            Assert.Equal(CInt(host.Form.DisplaysWidth * 10 / 100), host.UI(Function() w1.b4url.Left))
            Assert.Equal(CInt(host.Form.DisplaysWidth * 50 / 100), host.UI(Function() w1.b4url.Width))

            Const pop As String = "http://demo.signage.test/pop.html"
            OpenWindow(host, w1, pop)
            PlayerHost.WaitFor(Function() Entry(host, pop) IsNot Nothing, "the popup")
            ' The popup's entry names its opener in popid, and the opener lists the popup url in
            ' PopUpstack; StopPopup4ID on the opener's id clears both.
            Assert.Equal("w1", Entry(host, pop).popid)
            Assert.Equal(pop, w1.PopUpstack.Single())
            host.UI(Sub() host.Form.StopPopup4ID("w1"))
            Assert.Null(Entry(host, pop))
            Assert.Empty(w1.PopUpstack)

            ' Reopened to test the other way of removal: the close button, a Button in BrowserP
            ' named after the url it closes.
            OpenWindow(host, w1, pop)
            PlayerHost.WaitFor(Function() Entry(host, pop) IsNot Nothing, "the popup")
            Dim closeButton = Function(url As String) host.UI(Function() host.Form.BrowserP.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Name = url))
            ' OnClick is protected, so it is invoked by reflection on the UI thread to raise Click
            ' as a real click would.
            Dim click = Sub(b As Button) host.UI(Sub() GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b, {EventArgs.Empty}))
            click(closeButton(pop))
            Assert.Null(Entry(host, pop))
            Assert.Empty(w1.PopUpstack)
            Assert.NotNull(closeButton(w1.url))
            ' After the popup is gone, the opener's own button is still there, and clicking it
            ' removes both the opener's entry and the button.
            click(closeButton(w1.url))
            Assert.Null(Entry(host, "w1"))
            Assert.Null(closeButton(w1.url))
            vi2vp.StartChrome4URL("{""id"":""w2"",""url"":""http://demo.signage.test/w2.html"",""x"":0,""y"":0,""width"":10,""height"":10}")
            PlayerHost.WaitFor(Function() Entry(host, "w2") IsNot Nothing, "the window")
            vi2vp.KillAllChrome4URL()
            ' ToList copies the list on the UI thread, so the assertion does not read the live
            ' list from the test thread.
            Assert.Empty(host.UI(Function() host.Form.B4UrlList.ToList()))

            ' A relative url registers nothing, so the id can be used again with a valid one.
            vi2vp.StartChrome4URL("{""id"":""w3"",""url"":""w3.html"",""x"":0,""y"":0,""width"":10,""height"":10}")
            vi2vp.StartChrome4URL("{""id"":""w3"",""url"":""http://demo.signage.test/w3.html"",""x"":0,""y"":0,""width"":10,""height"":10}")
            ' The ?. covers the time before the entry exists, and the url check waits for the
            ' entry made from the valid call.
            PlayerHost.WaitFor(Function() Entry(host, "w3")?.url = "http://demo.signage.test/w3.html" AndAlso Entry(host, "w3").FrameLoaded, "the window at its valid url")
        End Using
    End Sub

    ''' <summary>A window whose browser never got its core is still closed, by id and by its close button.</summary>
    <Fact>
    Public Sub WindowsWithoutBrowserCoreAreClosed()
        Using host As New PlayerHost()
            For Each id In {"u1", "u2"}
                ' Each entry is built by hand and added straight to B4UrlList and BrowserP without
                ' going through StartChrome4URL.
                Dim bare As New Vplayer.data4url With {.id = id, .MainBID = id, .url = $"http://demo.signage.test/{id}.html"}
                host.UI(Sub()
                            bare.b4url = New Microsoft.Web.WebView2.WinForms.WebView2 With {.Tag = id, .Source = New Uri(bare.url)}
                            host.Form.B4UrlList.Add(bare)
                            host.Form.BrowserP.Controls.Add(bare.b4url)
                        End Sub)
            Next
            host.HostObject("vi2vp").StopChrome4URL("u1")
            Assert.Null(Entry(host, "u1"))
            ' ClosePopupAdd adds the close button for that browser, named after its url, which is
            ' then clicked.
            host.UI(Sub() host.Form.ClosePopupAdd(Entry(host, "u2").b4url))
            Dim button = host.UI(Function() host.Form.BrowserP.Controls.OfType(Of Button).First(Function(b) b.Name = "http://demo.signage.test/u2.html"))
            host.UI(Sub() GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(button, {EventArgs.Empty}))
            Assert.Null(Entry(host, "u2"))
        End Using
    End Sub

    ''' <summary>A popup that has loaded reloads its restartonce opener once.</summary>
    <Fact>
    Public Sub PopupReloadsItsRestartonceOpener()
        Using host As New PlayerHost()
            host.HostObject("vi2vp").StartChrome4URL("{""id"":""r1"",""url"":""http://demo.signage.test/r1.html"",""x"":0,""y"":0,""width"":50,""height"":50,""macrotext"":""usepopup restartonce""}")
            ' On its first load the window is replaced once by its own restart.
            PlayerHost.WaitFor(Function() Entry(host, "r1") IsNot Nothing AndAlso Entry(host, "r1").isPopup AndAlso Entry(host, "r1").FrameLoaded, "the restarted window")
            Assert.False(Entry(host, "r1").isRestartet)
            Const pop As String = "http://demo.signage.test/r1pop.html"
            OpenWindow(host, Entry(host, "r1"), pop)
            PlayerHost.WaitFor(Function() Entry(host, pop) IsNot Nothing AndAlso Entry(host, pop).FrameLoaded, "the popup")
            PlayerHost.WaitFor(Function() Entry(host, "r1").isRestartet, "the opener's reload")
        End Using
    End Sub

    ''' <summary>A window's macro runs after its page has loaded; a fill that does not read back its value skips the trigger unless it ignores errors.</summary>
    <Fact>
    Public Sub WindowMacroRunsAfterLoad()
        Using host As New PlayerHost()
            ' Each item is an id and a macro separated by a bar. In the JSON string the \n becomes
            ' a line break, so trigger #login is a second macro line.
            For Each macro In {"m1|fill #user demo", "m2|IgnoreError fill #user demo"}
                Dim id As String = macro.Split("|"c)(0)
                host.HostObject("vi2vp").StartChrome4URL($"{{""id"":""{id}"",""url"":""http://demo.signage.test/{id}.html"",""x"":0,""y"":0,""width"":100,""height"":100,""macrotext"":""{macro.Split("|"c)(1)}\ntrigger #login""}}")
                ' Waits until the fill's insertText script has been sent to that window's
                ' CoreWebView2.
                PlayerHost.WaitFor(Function() Entry(host, id) IsNot Nothing AndAlso host.PageScripts(Entry(host, id).b4url.CoreWebView2).Any(Function(s) s.Contains("insertText', false, ""demo"")")), "the fill")
            Next
            Dim sent = Function(id As String) String.Join("|", host.PageScripts(Entry(host, id).b4url.CoreWebView2))
            Assert.Contains("var fieldname = document.getElementById('user');", sent("m1"))
            Assert.DoesNotContain("'login'", sent("m1"))
            ' Line breaks are replaced so that the regex dot can span them; the click on login
            ' must come after the inserted text.
            Assert.Matches("insertText', false, ""demo""\).*document\.getElementById\('login'\)\.click\(\)", sent("m2").Replace(vbLf, " ").Replace(vbCr, " "))

            ' A checkbox sets the box's live state; after a step that succeeded, every alternate block is skipped.
            host.HostObject("vi2vp").StartChrome4URL("{""id"":""m3"",""url"":""http://demo.signage.test/m3.html"",""x"":0,""y"":0,""width"":100,""height"":100,""macrotext"":""checkbox #agree true\nalternate1\ntrigger #alt1\nalternate2\ntrigger #alt2\nalternate3\ntrigger #alt3""}")
            PlayerHost.WaitFor(Function() Entry(host, "m3") IsNot Nothing AndAlso sent("m3").Contains("setAttribute('checked'"), "the checkbox")
            ' A check that something was not sent cannot be waited for, so this pause gives any
            ' alternate block time to be sent first.
            Thread.Sleep(500)
            Assert.Contains("fieldname.checked = true;", sent("m3"))
            Assert.DoesNotContain("'alt", sent("m3"))
            ' ErrorLog reads today's error file, which is empty when the file does not exist.
            Assert.DoesNotContain("ExecutePageMacro", host.ErrorLog())
        End Using
    End Sub

    <Fact>
    Public Sub CallsIntoThePageAreExecuted()
        Using host As New PlayerHost()
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' Both calls return at once. The scripts reach the page later, which is why they are
            ' checked only after waiting; an empty second argument arrives as 'false'.
            Assert.Equal("Executed in VI", vi2vp.TriggerActioninVI("a1", "on"))
            Assert.Equal("Executed in VI", vi2vp.SetVeltatroArtsInVI("{""a"":1}", ""))
            PlayerHost.WaitFor(Function() host.PageScripts().Contains("VeltatroArtsFromVP('{""a"":1}','false');"), "the page call")
            Assert.Contains("ActionTrigger('a1','on');", host.PageScripts())
        End Using
    End Sub

    ''' <summary>A screencast sends a frame per ScreenCastTimer tick until its time is used up; the page can then ask for another.</summary>
    <Fact>
    Public Sub ScreencastSendsFramesUntilItsTimeIsUp()
        Using host As New PlayerHost()
            ' With 2500 ms, two frames arrive in the device's screenshots folder on the server,
            ' and a further 2.5 s adds none. The second GetScreenCast must start the frames again,
            ' and the timer is stopped so that no tick runs while the form closes.
            host.Form.ScreenCastDuration = 2500
            host.HostObject("vi2vp").GetScreenCast()
            Dim shots As String = Path.Combine(host.Server.DataDir, "screenshots", "dev1")
            PlayerHost.WaitFor(Function() Directory.Exists(shots) AndAlso Directory.GetFiles(shots).Length >= 2, "two frames")
            Thread.Sleep(2500)
            Assert.Equal(2, Directory.GetFiles(shots).Length)
            host.HostObject("vi2vp").GetScreenCast()
            PlayerHost.WaitFor(Function() Directory.GetFiles(shots).Length >= 4, "frames of a second screencast")
            host.UI(Sub() host.Form.ScreenCastTimer.Stop())
        End Using
    End Sub

    ''' <summary>The window flags come from macrotext; notusepopup wins over usepopup.</summary>
    <Fact>
    Public Sub WindowFlagsFromMacrotext()
        Using host As New PlayerHost()
            ' closepopup is not among the keywords, so it keeps False.
            host.HostObject("vi2vp").StartChrome4URL("{""id"":""f1"",""url"":""http://demo.signage.test/f1.html"",""x"":0,""y"":0,""width"":10,""height"":10,""macrotext"":""usepopup notusepopup restartonce hideshowwindow""}")
            PlayerHost.WaitFor(Function() Entry(host, "f1") IsNot Nothing, "the window")
            Dim f1 = Entry(host, "f1")
            Assert.False(f1.usepopup)
            Assert.True(f1.restartonce)
            Assert.True(f1.hideshowwindow)
            Assert.False(f1.closepopup)
        End Using
    End Sub

    <Fact>
    Public Sub QuerySelectors()
        Using host As New PlayerHost()
            ' GetQuerySelector is non-public, so it is called by reflection. # selects by id, a
            ' dot selects by class with the index in brackets, and $ selects by name with index 0
            ' when none is given.
            Dim selector = Function(field As String) CStr(GetType(Vplayer.VplayerF).GetMethod("GetQuerySelector", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(host.Form, {field}))
            Assert.Equal("document.getElementById('user')", selector("#user"))
            Assert.Equal("document.getElementsByClassName('btn')[2]", selector(".btn(2)"))
            Assert.Equal("document.getElementsByName('mail')[0]", selector("$mail"))
        End Using
    End Sub

    ''' <summary>addItemReportD adds the time of an item already in the day's file, and appends a new one.</summary>
    <Fact>
    Public Sub ItemReportDMergesByDeviceAndItem()
        Using host As New PlayerHost()
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' The second call sends the same item again plus one whose itemid ends in
            ' 999999999999; deviceid is unchanged. With tts 5, the repeated item adds up to dtime
            ' 10 and the new item is appended with 5.
            Const item As String = "{""itemid"":""11111111-1111-1111-1111-111111111111"",""deviceid"":""22222222-2222-2222-2222-222222222222"",""tts"":5,""itemtitle"":""A""}"
            vi2vp.addItemReportD("[" & item & "]")
            vi2vp.addItemReportD("[" & item & "," & item.Replace("1111-111111111111", "1111-999999999999") & "]")
            ' The day's file is named dd.MM.yyyy_D.json in ItemReportPath.
            Dim report = Newtonsoft.Json.Linq.JArray.Parse(File.ReadAllText(Path.Combine(PlayerHost.ItemReportPath, Date.Now.Date.ToString("dd.MM.yyyy") & "_D.json")))
            Assert.Equal(2, report.Count)
            Assert.Equal(10, CInt(report(0)("dtime")))
            Assert.Equal(5, CInt(report(1)("dtime")))
        End Using
    End Sub
End Class
