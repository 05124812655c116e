''' <summary>Screens, monitor power and window state, on the win32 stand-in.</summary>
Public Class DisplayTests

    ''' <summary>
    ''' Opens the display report with F7, copies its message text, closes the dialog and waits until
    ''' it is gone. PressForDialog returns any visible form other than the player, so a report left
    ''' open would be handed back again by the next call.
    ''' </summary>
    Private Shared Function DisplayData(host As PlayerHost) As String
        Dim dialog As Form = host.PressForDialog(Keys.F7)
        Dim text As String = PlayerHost.MessageText(dialog)
        PlayerHost.CloseDialog(dialog)
        PlayerHost.WaitFor(Function() dialog.IsDisposed OrElse Not dialog.Visible, "the dialog to close")
        Return text
    End Function

    ''' <summary>
    ''' The player starts with OnOffDisplayProcess set to ddc. The off/on pair is then repeated
    ''' after switching the property to windows, so each of the two processes must report back the
    ''' power state it set.
    ''' </summary>
    <Fact>
    Public Sub DisplayDataShowsPowerSetByDdcAndByWindows()
        ' The string is appended inside the player's entry in config.json, which is why it starts
        ' with a comma.
        Using host As New PlayerHost(", ""OnOffDisplayProcess"":""ddc""")
            ' The host object is kept as a late-bound Object, so its methods are called as page
            ' scripts would call them: 2 turns the display off and -1 turns it back on.
            Dim vi2vp As Object = host.HostObject("vi2vp")
            Dim shown As String = DisplayData(host)
            Assert.Contains("Name: Display 0", shown)
            Assert.Contains("DDC Power Support: True, Power State: on", shown)
            vi2vp.SetDisplayState(2)
            Assert.Contains("Power State: off", DisplayData(host))
            vi2vp.SetDisplayState(-1)
            Assert.Contains("Power State: on", DisplayData(host))
            ' The process is switched on the running player's settings without restarting it.
            host.Form.Player.OnOffDisplayProcess = "windows"
            vi2vp.SetDisplayState(2)
            Assert.Contains("Power State: off", DisplayData(host))
            vi2vp.SetDisplayState(-1)
            Assert.Contains("Power State: on", DisplayData(host))
        End Using
    End Sub

    ''' <summary>Only -1, 1 and 2 have a DDC value (1, 4, 5); any other state sends 0.</summary>
    <Fact>
    Public Sub SetDisplayStateMapsStatesToD6()
        Using host As New PlayerHost(", ""OnOffDisplayProcess"":""ddc""")
            ' The first monitor that DDCTools lists is read back through VCP code D6 after each
            ' SetDisplayState call, which runs on the UI thread.
            Dim ddc As New pellaVik.DDCTools()
            Dim monitor = ddc.GetMonitors().First()
            host.UI(Sub() host.Form.SetDisplayState(1))
            Assert.Equal(4UI, host.Form.GetPowerStateOfMonitor(monitor, "D6"))
            host.UI(Sub() host.Form.SetDisplayState(3))
            Assert.Equal(0UI, host.Form.GetPowerStateOfMonitor(monitor, "D6"))
            ' Ending on -1 leaves D6 at 1, the powered-on value, for the tests that follow.
            host.UI(Sub() host.Form.SetDisplayState(-1))
            Assert.Equal(1UI, host.Form.GetPowerStateOfMonitor(monitor, "D6"))
        End Using
    End Sub

    ''' <summary>A cloud screens.json that asks for another mode, with ForceDisplaySettings, changes the display; RestoreDisplaySettings returns to the previous mode.</summary>
    <Fact>
    Public Sub ScreensJsonModeIsAppliedAndRestored()
        ' Version 2 lists mode 1 (1024x768) and mode 2 (1280x720), and its top-level size asks for
        ' 1024x768.
        Dim screens As String = "{""version"":2,""allScreens"":[{""name"":""Display 0"",""devicestring"":""Stand-in monitor"",""active"":true,""width"":1024,""height"":768,""bitsperpel"":32,""frequency"":60," &
            """devicemodi"":[{""id"":1,""width"":1024,""height"":768,""frequency"":60,""bitsperpel"":32},{""id"":2,""width"":1280,""height"":720,""frequency"":60,""bitsperpel"":32}]}]}"
        ' prepare runs before the form exists. It sets the display to 1280x720 so that the
        ' requested mode differs, puts version 2 on the cloud path devices/vp/dev1, and writes a
        ' local version 1 that records 1280x720. The display can only end at 1024 if the cloud
        ' copy is applied.
        Using host As New PlayerHost(", ""ForceDisplaySettings"":true", prepare:=Sub(h)
                                                                              Call New Vplayer.Resolution().ChangeDisplaySettings(New Vplayer.hwscreen With {.name = "Display 0"}, New Vplayer.deviceMode With {.width = 1280, .height = 720, .frequency = 60, .bitsperpel = 32}, True)
                                                                              h.Server.Put(screens, "devices", "vp", "dev1", "screens.json")
                                                                              ' Only the top-level size is followed directly by
                                                                              ' bitsperpel, so the second Replace leaves the
                                                                              ' devicemodi entries unchanged; in those entries
                                                                              ' frequency follows height.
                                                                              File.WriteAllText(Path.Combine(PlayerHost.ExeDir, "screens.json"), screens.Replace("""version"":2", """version"":1").Replace("""width"":1024,""height"":768,""bitsperpel""", """width"":1280,""height"":720,""bitsperpel"""))
                                                                          End Sub)
            Dim res As New Vplayer.Resolution()
            Assert.Equal(1024UI, res.GetDisplayData("Display 0").dmPelsWidth)
            ' The space after the colon shows the file was rewritten by the player's own
            ' serializer, because the string written in prepare has no spaces.
            Assert.Contains("""width"": 1024", File.ReadAllText(Path.Combine(PlayerHost.ExeDir, "screens.json")))
            ' The expected string is built from what GetDisplayData reports after the restore, so
            ' it holds whatever the earlier mode was; 60 is the frequency of both listed modes.
            Dim restored As String = res.RestoreDisplaySettings("Display 0")
            Dim previous = res.GetDisplayData("Display 0")
            Assert.NotEqual(1024UI, previous.dmPelsWidth)
            Assert.Equal($"{previous.dmPelsWidth}x{previous.dmPelsHeight}x60", restored)
        End Using
    End Sub

    ''' <summary>getDMbySpecs takes the first listed mode that fits, -1 matching anything; ChangeDisplaySettings turns a landscape mode to portrait and back, applies a new mode together with a new position, and refuses a mode the adapter lacks.</summary>
    <Fact>
    Public Sub ModeChoiceAndOrientation()
        Using host As New PlayerHost()
            Dim res As New Vplayer.Resolution()
            ' getDMbySpecs takes the display name as the byte array from Str2ByteA.
            Dim name As Byte() = res.Str2ByteA("Display 0")
            Assert.Equal(1280UI, res.getDMbySpecs(name, 720, -1, -1, -1, -1).dmPelsWidth)
            ' When no listed mode fits the request, the call returns a mode of width 0 rather than
            ' failing.
            Assert.Equal(0UI, res.getDMbySpecs(name, 600, 800, 75, -1, -1).dmPelsWidth)
            Dim screen As New Vplayer.hwscreen With {.name = "Display 0"}
            Dim mode As New Vplayer.deviceMode With {.width = 1280, .height = 720, .frequency = 60, .bitsperpel = 32}
            ' With False the same 1280x720 mode is applied turned to portrait, giving orientation
            ' 1 and a width of 720, the former height. True turns it back to landscape
            ' (orientation 0), and repeating the identical call then reports NoChangeNeeded.
            Assert.Equal(Vplayer.Resolution.DISP_CHANGE.Successful, res.ChangeDisplaySettings(screen, mode, False))
            Dim portrait = res.GetDisplayData("Display 0")
            Assert.Equal(1UI, portrait.dmDisplayOrientation)
            Assert.Equal(720UI, portrait.dmPelsWidth)
            Assert.Equal(Vplayer.Resolution.DISP_CHANGE.Successful, res.ChangeDisplaySettings(screen, mode, True))
            Assert.Equal(0UI, res.GetDisplayData("Display 0").dmDisplayOrientation)
            Assert.Equal(Vplayer.Resolution.DISP_CHANGE.NoChangeNeeded, res.ChangeDisplaySettings(screen, mode, True))
            Dim moved As New Vplayer.hwscreen With {.name = "Display 0", .x = 0, .y = 0}
            ' The fourth argument True, with a screen that carries x and y, applies the 1024x768
            ' mode together with that position.
            Assert.Equal(Vplayer.Resolution.DISP_CHANGE.Successful, res.ChangeDisplaySettings(moved, New Vplayer.deviceMode With {.width = 1024, .height = 768, .frequency = 60, .bitsperpel = 32}, True, True))
            Assert.Equal(1024UI, res.GetDisplayData("Display 0").dmPelsWidth)
            ' 800x600 at 75 is the request getDMbySpecs found no mode for above, so the change is
            ' refused and the width stays 1024.
            Assert.Equal(Vplayer.Resolution.DISP_CHANGE.BadMode, res.ChangeDisplaySettings(screen, New Vplayer.deviceMode With {.width = 800, .height = 600, .frequency = 75, .bitsperpel = 32}, True))
            Assert.Equal(1024UI, res.GetDisplayData("Display 0").dmPelsWidth)
            ' Leaves the display at 1280x720 landscape for the tests that follow; the result is
            ' not checked.
            res.ChangeDisplaySettings(screen, mode, True)
        End Using
    End Sub

    ''' <summary>A stored monitor found by its description on another connector takes that connector's name, its entry is
    ''' then kept up to date from its screen, and every rewrite of screens.json keeps a backup of its own.</summary>
    <Fact>
    Public Sub StoredScreenEntryFollowsItsMonitor()
        Dim screensFile As String = Path.Combine(PlayerHost.ExeDir, "screens.json")
        ' The stored entry names Display 7 with boundswidth 0, while the only display is Display 0
        ' with the same devicestring. After start the entry must carry Display 0 and the primary
        ' screen's width.
        Using host As New PlayerHost(prepare:=Sub(h) File.WriteAllText(screensFile, "{""version"":1,""allScreens"":[{""name"":""Display 7"",""DisplayName"":""Display 7"",""devicestring"":""Stand-in monitor"",""active"":true,""boundswidth"":0}]}"))
            Dim stored = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(screensFile))("allScreens").Single()
            Assert.Equal("Display 0", CStr(stored("name")))
            Assert.Equal(Screen.PrimaryScreen.Bounds.Width, CInt(stored("boundswidth")))
            ' Backups are counted after the rewrite done at start, so the assertion below counts
            ' only the next rewrite.
            Dim backups As Integer = Directory.GetFiles(PlayerHost.ExeDir, "screens.json_*").Length
            ' Waits over a second so the next rewrite does not fall in the same second as the one
            ' at start.
            Thread.Sleep(1100)
            ' CheckSetScreensResolution is non-public, so it is invoked by reflection on the UI
            ' thread. The Task it returns is waited on from the test thread; waiting inside Invoke
            ' would hold the message loop the task may need.
            host.UI(Function() CType(GetType(Vplayer.VplayerF).GetMethod("CheckSetScreensResolution", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(host.Form, Nothing), Task)).Wait()
            Assert.Equal(backups + 1, Directory.GetFiles(PlayerHost.ExeDir, "screens.json_*").Length)
        End Using
    End Sub

    ''' <summary>A stored mode that the adapter refuses is not applied: the display keeps its mode across two starts.</summary>
    <Fact>
    Public Sub RefusedStoredModeKeepsTheCurrentMode()
        Dim res As New Vplayer.Resolution()
        ' modeid 2 points at 1280x720 at 75 Hz, while the display is kept at 1024x768 at 60 Hz.
        Dim screens As String = "{""version"":1,""allScreens"":[{""name"":""Display 0"",""devicestring"":""Stand-in monitor"",""active"":true,""modeid"":2," &
            """devicemodi"":[{""id"":1,""width"":1024,""height"":768,""frequency"":60,""bitsperpel"":32},{""id"":2,""width"":1280,""height"":720,""frequency"":75,""bitsperpel"":32}]}]}"
        ' The second start uses the screens.json the first start left behind, which is read back
        ' at the end of each pass. A refused mode therefore must not be stored in a form that gets
        ' applied on the next start.
        For Each start In {1, 2}
            Using host As New PlayerHost(prepare:=Sub(h)
                                                      ' The mode is reset and the file written inside
                                                      ' prepare, so both happen before each form is
                                                      ' created.
                                                      res.ChangeDisplaySettings(New Vplayer.hwscreen With {.name = "Display 0"}, New Vplayer.deviceMode With {.width = 1024, .height = 768, .frequency = 60, .bitsperpel = 32}, True)
                                                      File.WriteAllText(Path.Combine(PlayerHost.ExeDir, "screens.json"), screens)
                                                  End Sub)
                Assert.Equal(1024UI, res.GetDisplayData("Display 0").dmPelsWidth)
                screens = File.ReadAllText(Path.Combine(PlayerHost.ExeDir, "screens.json"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub PlayerStateAndOtherPrograms()
        Using host As New PlayerHost()
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' min leaves full-screen mode, and max makes the window borderless.
            vi2vp.SetCosPlayerState("min")
            Assert.False(host.Form.IsFSMode)
            vi2vp.SetCosPlayerState("max")
            Assert.Equal(FormBorderStyle.None, host.UI(Function() host.Form.FormBorderStyle))
            ' The string is split on semicolons with the program path first. StopWinApp is given
            ' the same path, and the result is checked by process name.
            vi2vp.StartWinApp("/bin/sleep;37;false;false")
            PlayerHost.WaitFor(Function() Process.GetProcessesByName("sleep").Any(), "the started program")
            vi2vp.StopWinApp("/bin/sleep")
            PlayerHost.WaitFor(Function() Not Process.GetProcessesByName("sleep").Any(), "the program to stop")
            ' Empty flags keep their default: the player steps back for the program.
            host.Form.IsFSMode = True
            vi2vp.StartWinApp("/bin/sleep;38;;")
            Assert.False(host.Form.IsFSMode)
            vi2vp.StopWinApp("/bin/sleep")
            ' A program that cannot start leaves the window's layout working.
            vi2vp.StartWinApp("/nonexistent/program")
            ' Resizing a normal window forces a layout pass, after which BrowserP must still fill
            ' the client width.
            host.UI(Sub()
                        host.Form.WindowState = FormWindowState.Normal
                        host.Form.Size = New System.Drawing.Size(700, 500)
                    End Sub)
            Assert.Equal(host.UI(Function() host.Form.ClientSize.Width), host.UI(Function() host.Form.BrowserP.Width))
        End Using
    End Sub
End Class
