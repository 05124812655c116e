' Places the player window on the monitors named by its display group, and keeps the per-monitor
' screen file and the main configuration in step with what Windows reports. SetCosScreens first
' loads or regenerates the screen list (configLSOScreens). It then looks up the player's display
' entry and its comma-separated GroupHW monitor list, matches those monitors against attached
' Windows screens, and lays the window over one monitor, a vertical stack or a horizontal row.
' When the group cannot be used, it falls back to free monitors not claimed by other players, and
' then rewrites GroupHW or adds a new display entry. The flags updateScreenData and
' updateConfigData are set along the way. At the end they decide whether the screen file and the
' config file are backed up and rewritten and, when upload is set, sent to the server.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exceptions raised anywhere in the body are caught and logged by the outer handler rather
    ''' than passed to the awaiting caller. The upload argument affects only the final step: after a
    ''' local rewrite, the screen file is posted to FileManagement and the config file is pushed
    ''' through ManageConfigFile.
    ''' </summary>
    Public Async Function SetCosScreens(Optional upload As Boolean = False) As Threading.Tasks.Task

        Try
            ' Filled with Screen.AllScreens only once a GroupHW list is being matched. The
            ' bounds-mode origin further down takes its smallest X and Y from this full list, not
            ' from the group's monitors.
            Dim screens As New List(Of Screen)

            Dim JsonScreens As String
            ' NoCorrectScreensFound switches on the recovery section after the main layout.
            ' findScreens selects which recovery path runs: true when the group's monitors are all
            ' gone but free monitors exist, false when the display entry or its GroupHW is
            ' missing. NoCorrectDisplayFound means a brand new display entry has to be added.
            Dim NoCorrectScreensFound As Boolean = False
            Dim findScreens As Boolean = False
            Dim NoCorrectDisplayFound As Boolean = False
            ' Set whenever a field of an entry in configLSOScreens is changed. Together with
            ' Player.EnumDisplays it decides whether the screen file is rewritten at the end.
            Dim updateScreenData = False
            ' True when the screen file was just regenerated, is missing or could not be read, so
            ' it has to be read again before use. A file that parsed with at least one entry
            ' leaves this False and the first parse is kept.
            Dim FoundScreens As Boolean = False

            Dim configLSOScreens As ConfigScreens = Nothing
            ' Attached monitors that no other player's GroupHW claims. It is filled only when none
            ' of this player's group monitors are usable, and it feeds the findScreens recovery
            ' path.
            Dim AvailableDisplayScreens As New List(Of Resolution.DISPLAY_DEVICE)
            Dim theDisplay As display = Nothing

            If File.Exists(ScreensFile) Then

                Dim theContent As String = File.ReadAllText(ScreensFile)
                Dim screensFileError As Boolean = False

                Try

                    ' An empty screen list counts as stale. When the player may enumerate
                    ' displays, the file is deleted and CheckSetScreensResolution is awaited to
                    ' write a fresh one, which the second read below picks up.
                    configLSOScreens = JsonConvert.DeserializeObject(Of ConfigScreens)(theContent)
                    If configLSOScreens.allScreens.Count = 0 AndAlso Me.Player.EnumDisplays Then
                        'update false screens.json
                        File.Delete(ScreensFile)
                        Await CheckSetScreensResolution()
                        FoundScreens = True
                    End If
                Catch ex As Exception
                    ' continue
                    FoundScreens = True
                    ' Any failure while parsing or reading allScreens lands here, for example JSON
                    ' that yields no object. The file is regenerated below only when EnumDisplays
                    ' allows it; otherwise the second read fails again and falls back to an empty
                    ' ConfigScreens.
                    screensFileError = True
                End Try

                If screensFileError AndAlso Me.Player.EnumDisplays Then
                    'write screens.json and try again
                    File.Delete(ScreensFile)
                    Await CheckSetScreensResolution()
                End If

            Else
                ' create new Screens.json
                If Me.Player.EnumDisplays = True Then
                    ' No screen file yet: one is generated only when enumeration is allowed.
                    ' FoundScreens is set either way, so the code below uses a fresh ConfigScreens
                    ' if nothing was written.
                    Await CheckSetScreensResolution()
                End If
                FoundScreens = True
            End If

            ' Second read of the screen file. Both a parse failure and a missing file give a fresh
            ' ConfigScreens, so every later lookup runs against a complete object instead of a
            ' half-read one.
            If FoundScreens Then
                If File.Exists(ScreensFile) Then
                    'read screens.json
                    Dim screensContent As String = File.ReadAllText(ScreensFile)
                    Try
                        configLSOScreens = JsonConvert.DeserializeObject(Of ConfigScreens)(screensContent)
                    Catch ex As Exception
                        configLSOScreens = New ConfigScreens
                    End Try
                Else
                    'no Screen are online
                    configLSOScreens = New ConfigScreens
                End If
            End If

            ' The player names its display entry. An empty name, or a name not found in
            ' ConfigData.displays, skips all layout here and sets both recovery flags.
            If Not String.IsNullOrEmpty(Player.display) Then
                theDisplay = ConfigData.displays.Find(Function(x) x.name = Player.display)

                If theDisplay IsNot Nothing Then

                    ' GroupHW is a comma-separated list of monitor identifiers, for example "1,2".
                    ' Each piece is matched case-insensitively as a substring of a Windows
                    ' Screen.DeviceName.
                    If Not String.IsNullOrEmpty(theDisplay.GroupHW) Then

                        screens = Screen.AllScreens.ToList
                        ' GetScreensAndData supplies device records whose StateFlags tell whether
                        ' a monitor is attached to the desktop. Screen.AllScreens gives only the
                        ' geometry and the primary flag.
                        Dim displayscreens = (New Resolution).GetScreensAndData
                        Dim WorkScreens As New List(Of Screen)
                        ' WorkScreens keeps the GroupHW order, so the first listed monitor seeds
                        ' the minimum edge in the loops below. A piece is kept only when a Windows
                        ' screen matches, the device record has a non-empty DisplayName and the
                        ' record carries the AttachedToDesktop flag.
                        For Each HWDisplayName In theDisplay.GroupHW.Split(",")
                            Dim checkScreen = screens.Find(Function(x) x.DeviceName.ToLower.IndexOf(HWDisplayName.ToLower) >= 0)
                            If checkScreen IsNot Nothing Then
                                ' DISPLAY_DEVICE is a structure here; further down its DisplayName
                                ' is set on a variable declared without New. So when no record
                                ' matches, List.Find returns its default value, and the empty
                                ' DisplayName fails the check below.
                                Dim dispdev = displayscreens.Find(Function(x) x.DeviceName.ToLower.IndexOf(HWDisplayName.ToLower) >= 0)
                                If Not String.IsNullOrEmpty(dispdev.DisplayName) AndAlso
                                    dispdev.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop) Then
                                    WorkScreens.Add(checkScreen)
                                End If
                            End If
                        Next

                        ' At least one group monitor is live. The form is made borderless and set
                        ' to Normal first, because Size and Location only take visible effect on a
                        ' form that is not maximized.
                        If WorkScreens.Count > 0 Then
                            'Group is ok with at least one screen
                            'hier Beginn Findscreen
                            ' variables
                            Dim maxHeightWorkScreens = 0
                            ' The heights and widths collect the size of the combined area. When
                            ' stacked, heights add up and the narrowest width wins; side by side,
                            ' widths add up and the lowest height wins. newScreenformatX and
                            ' newScreenformatY track the smallest left or top edge.
                            Dim maxWidthWorkScreens = 0
                            Dim newScreenformatX = 0
                            Dim newScreenformatY = 0
                            ' SetWinFullScreen stays True for the stacked layout and is cleared
                            ' for side by side. The adjust-fullscreen step reads it to decide
                            ' which axis takes the aggregated origin.
                            Dim SetWinFullScreen = True

                            Dim GroupScreenResolution As System.Drawing.Size
                            Dim GroupScreenXScale As Single
                            Dim GroupScreenYScale As Single
                            Dim workScreenResolution As System.Drawing.Size
                            Dim workScreenXScale As Single
                            Dim WorkScreenYScale As Single
                            Dim newScreenPoint As System.Drawing.Point

                            Me.WindowState = FormWindowState.Normal
                            Me.FormBorderStyle = FormBorderStyle.None
                            ' Windows fullscreen mode places the window only for a single group
                            ' monitor. With two or more monitors in this mode nothing in this
                            ' block sizes or moves the window; only TopMost and BringToFront after
                            ' it apply.
                            If Me.Player.UseWinFullScreen Then
                                If WorkScreens.Count = 1 Then
                                    ' Entries are looked up first by name and then by
                                    ' DisplayName, both holding the screen's DeviceName.
                                    Dim theLSOScreen1 = configLSOScreens.allScreens.Find(Function(x) x.name = WorkScreens(0).DeviceName)
                                    ' Screen entries are looked up by name first and by
                                    ' DisplayName second, and both are compared with the full
                                    ' Windows DeviceName.
                                    If theLSOScreen1 Is Nothing Then
                                        theLSOScreen1 = configLSOScreens.allScreens.Find(Function(x) x.DisplayName = WorkScreens(0).DeviceName)
                                    End If
                                    Dim theWinScreen = WorkScreens.FirstOrDefault
                                    ' On the primary monitor the form is simply maximized.
                                    ' getRealScreenData is still called, and its resolution, not
                                    ' the window size, sets DisplaysWidth and DisplaysHeight.
                                    If WorkScreens.FirstOrDefault.Primary Then
                                        Me.WindowState = FormWindowState.Maximized
                                        Call getRealScreenData(WorkScreens.FirstOrDefault, GroupScreenResolution, GroupScreenXScale, GroupScreenYScale)
                                        Me.DisplaysWidth = GroupScreenResolution.Width
                                        Me.DisplaysHeight = GroupScreenResolution.Height
                                        ' Each stored field is written only when it differs from
                                        ' the live value. So updateScreenData becomes true only on
                                        ' a real change, and an unchanged setup does not rewrite
                                        ' the screen file.
                                        If theLSOScreen1 IsNot Nothing Then

                                            If theLSOScreen1.sclX <> GroupScreenXScale Then
                                                theLSOScreen1.sclX = GroupScreenXScale
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.sclY <> GroupScreenYScale Then
                                                theLSOScreen1.sclY = GroupScreenYScale
                                                updateScreenData = True
                                            End If

                                            If theLSOScreen1.boundswidth <> theWinScreen.Bounds.Width Then
                                                theLSOScreen1.boundswidth = theWinScreen.Bounds.Width
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.boundsheight <> theWinScreen.Bounds.Height Then
                                                theLSOScreen1.boundsheight = theWinScreen.Bounds.Height
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.primary <> theWinScreen.Primary Then
                                                theLSOScreen1.primary = theWinScreen.Primary
                                                updateScreenData = True
                                            End If
                                            ' The id is the part of DeviceName after "display".
                                            ' For \\.\DISPLAY2, IndexOf on the lower-cased text
                                            ' gives 4, plus 7 is 11, and the substring is "2".
                                            ' When the text has no "display", IndexOf returns -1
                                            ' and the substring starts at index 6.
                                            If theLSOScreen1.id <> theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7) Then
                                                theLSOScreen1.id = theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7)
                                                updateScreenData = True
                                            End If
                                        End If
                                    Else

                                        ' hier Beginn winscreens number = 1, not Primary, not winfullscreen mode
                                        Call getRealScreenData(WorkScreens.FirstOrDefault, workScreenResolution, workScreenXScale, WorkScreenYScale)

                                        ' For a secondary monitor, the stored entry's x, y, width
                                        ' and height win. Without an entry, the Bounds origin and
                                        ' the real resolution are used: a monitor at Bounds (1920,
                                        ' 0) with real resolution 2560x1440 gives a 2560x1440
                                        ' window at (1920, 0).
                                        If theLSOScreen1 IsNot Nothing Then
                                            newScreenPoint = New System.Drawing.Point(theLSOScreen1.x, theLSOScreen1.y)
                                            Me.Size = New System.Drawing.Size(theLSOScreen1.width, theLSOScreen1.height)
                                        Else
                                            newScreenPoint = New System.Drawing.Point(WorkScreens.FirstOrDefault.Bounds.X, WorkScreens.FirstOrDefault.Bounds.Y)
                                            Me.Size = New System.Drawing.Size(workScreenResolution.Width, workScreenResolution.Height)
                                        End If
                                        Me.Location = newScreenPoint
                                        ' DisplaysWidth and DisplaysHeight come from the window
                                        ' size just applied, not from the monitor's resolution.
                                        Me.DisplaysWidth = Me.Size.Width
                                        Me.DisplaysHeight = Me.Size.Height
                                        'now it's Time to Update the LSOScreens
                                        If theLSOScreen1 IsNot Nothing Then
                                            ' Same compare-then-write sync as in the primary case,
                                            ' using the scale factors read for this secondary
                                            ' monitor.
                                            If theLSOScreen1.sclX <> workScreenXScale Then
                                                theLSOScreen1.sclX = workScreenXScale
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.sclY <> WorkScreenYScale Then
                                                theLSOScreen1.sclY = WorkScreenYScale
                                                updateScreenData = True
                                            End If

                                            If theLSOScreen1.boundswidth <> theWinScreen.Bounds.Width Then
                                                theLSOScreen1.boundswidth = theWinScreen.Bounds.Width
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.boundsheight <> theWinScreen.Bounds.Height Then
                                                theLSOScreen1.boundsheight = theWinScreen.Bounds.Height
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.primary <> theWinScreen.Primary Then
                                                theLSOScreen1.primary = theWinScreen.Primary
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.id <> theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7) Then
                                                theLSOScreen1.id = theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7)
                                                updateScreenData = True
                                            End If
                                        End If
                                    End If

                                End If
                            Else

                                ' A GroupFormat of "hochformat", compared case-insensitively,
                                ' stacks the group's monitors vertically. Any other value, or an
                                ' empty one, falls through to the side-by-side layout below.
                                If Not String.IsNullOrEmpty(theDisplay.GroupFormat) AndAlso theDisplay.GroupFormat.ToLower = "hochformat" Then

                                    Dim VworkScreenResolution As System.Drawing.Size
                                    Dim vWorkScreenXScale As Single
                                    Dim vWorkScreenYScale As Single

                                    ' The width starts at Integer.MaxValue so that the first
                                    ' monitor's width becomes the running minimum; heights start
                                    ' at 0 and are summed.
                                    maxWidthWorkScreens = Integer.MaxValue

                                    For i As Integer = 0 To WorkScreens.Count - 1

                                        ' find screen in sclscreens
                                        Dim theLSOScreen1 = configLSOScreens.allScreens.Find(Function(x) x.name = WorkScreens(i).DeviceName)
                                        If theLSOScreen1 Is Nothing Then
                                            theLSOScreen1 = configLSOScreens.allScreens.Find(Function(x) x.DisplayName = WorkScreens(i).DeviceName)
                                        End If

                                        'read real screen data
                                        Dim theWinScreen = WorkScreens(i)

                                        ' Get the real screen resolution of the monitor

                                        Call getRealScreenData(WorkScreens(i), VworkScreenResolution, vWorkScreenXScale, vWorkScreenYScale)

                                        'Logik Änderung 20240409
                                        If theLSOScreen1 IsNot Nothing Then
                                            ' The first monitor seeds the top edge and later ones
                                            ' lower it if they are smaller. For example, entries
                                            ' at y = 0 and y = 1080, each 1080 high, with widths
                                            ' 1920 and 1600, give top 0, height 2160 and width
                                            ' 1600.
                                            If i = 0 Then newScreenformatY = theLSOScreen1.y
                                            newScreenformatY = If(theLSOScreen1.y <= newScreenformatY, theLSOScreen1.y, newScreenformatY)
                                            maxHeightWorkScreens += theLSOScreen1.height
                                            maxWidthWorkScreens = If(theLSOScreen1.width <= maxWidthWorkScreens, theLSOScreen1.width, maxWidthWorkScreens)
                                        Else
                                            ' Without a stored entry, the top edge is the
                                            ' working-area Y multiplied by the monitor's Y scale,
                                            ' and the real resolution supplies height and width.
                                            ' The working area, unlike Bounds, starts below a
                                            ' taskbar docked at the top.
                                            If i = 0 Then newScreenformatY = CInt(WorkScreens(i).WorkingArea.Location.Y * vWorkScreenYScale)
                                            newScreenformatY = If(CInt(WorkScreens(i).WorkingArea.Location.Y * vWorkScreenYScale) > newScreenformatY, newScreenformatY, CInt(WorkScreens(i).WorkingArea.Location.Y * vWorkScreenYScale))
                                            maxHeightWorkScreens += VworkScreenResolution.Height
                                            maxWidthWorkScreens = If(VworkScreenResolution.Width <= maxWidthWorkScreens, VworkScreenResolution.Width, maxWidthWorkScreens)
                                        End If

                                        ' The stored entry for each stacked monitor, if there is
                                        ' one, is brought up to date in turn with the same
                                        ' compare-then-write rule.
                                        If theLSOScreen1 IsNot Nothing Then
                                            If theLSOScreen1.sclX <> vWorkScreenXScale Then
                                                theLSOScreen1.sclX = vWorkScreenXScale
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.sclY <> vWorkScreenYScale Then
                                                theLSOScreen1.sclY = vWorkScreenYScale
                                                updateScreenData = True
                                            End If

                                            If theLSOScreen1.boundswidth <> theWinScreen.Bounds.Width Then
                                                theLSOScreen1.boundswidth = theWinScreen.Bounds.Width
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.boundsheight <> theWinScreen.Bounds.Height Then
                                                theLSOScreen1.boundsheight = theWinScreen.Bounds.Height
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.primary <> theWinScreen.Primary Then
                                                theLSOScreen1.primary = theWinScreen.Primary
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.id <> theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7) Then
                                                theLSOScreen1.id = theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7)
                                                updateScreenData = True
                                            End If
                                        End If
                                    Next
                                Else

                                    ' hier Beginn Darstellung als Breitbildschirm (alles nebeneinander) 20240404 Querformat

                                    Dim newScreenResolution As System.Drawing.Size
                                    Dim newScreenXScale As Single
                                    Dim newScreenYScale As Single

                                    ' Mirror of the stacked case: height starts at
                                    ' Integer.MaxValue to take the minimum and widths are summed.
                                    ' SetWinFullScreen is cleared so the adjusted origin later
                                    ' comes from the X axis.
                                    maxHeightWorkScreens = Integer.MaxValue
                                    SetWinFullScreen = False
                                    For i As Integer = 0 To WorkScreens.Count - 1

                                        ' find screen in sclscreens

                                        Dim theLSOScreen1 = configLSOScreens.allScreens.Find(Function(x) x.name = WorkScreens(i).DeviceName)
                                        If theLSOScreen1 Is Nothing Then
                                            theLSOScreen1 = configLSOScreens.allScreens.Find(Function(x) x.DisplayName = WorkScreens(i).DeviceName)
                                        End If

                                        'read real screen data

                                        Dim theWinScreen = WorkScreens(i)

                                        ' Get the real screen resolution of the monitor

                                        Call getRealScreenData(WorkScreens(i), newScreenResolution, newScreenXScale, newScreenYScale)
                                        'Logik Änderung 20240409
                                        If theLSOScreen1 IsNot Nothing Then
                                            ' For example, entries at x = 0 and x = 1920, each
                                            ' 1920 wide, with heights 1080 and 1050, give left
                                            ' edge 0, width 3840 and height 1050.
                                            If i = 0 Then newScreenformatX = theLSOScreen1.x
                                            newScreenformatX = If(theLSOScreen1.x <= newScreenformatX, theLSOScreen1.x, newScreenformatX)
                                            maxHeightWorkScreens = If(theLSOScreen1.height <= maxHeightWorkScreens, theLSOScreen1.height, maxHeightWorkScreens)
                                            maxWidthWorkScreens += theLSOScreen1.width
                                        Else
                                            ' Without a stored entry, the left edge is the
                                            ' working-area X multiplied by the monitor's X scale,
                                            ' and the real resolution gives width and height.
                                            If i = 0 Then newScreenformatX = CInt(WorkScreens(i).WorkingArea.Location.X * newScreenXScale)
                                            newScreenformatX = If(CInt(WorkScreens(i).WorkingArea.Location.X * newScreenXScale) > newScreenformatX, newScreenformatX, CInt(WorkScreens(i).WorkingArea.Location.X * newScreenXScale))
                                            maxHeightWorkScreens = If(newScreenResolution.Height <= maxHeightWorkScreens, newScreenResolution.Height, maxHeightWorkScreens)
                                            maxWidthWorkScreens += newScreenResolution.Width
                                        End If

                                        ' from here write screen data for every monitor

                                        If theLSOScreen1 IsNot Nothing Then
                                            ' Per-monitor sync of the stored entry, the same as in
                                            ' the stacked loop.
                                            If theLSOScreen1.sclX <> newScreenXScale Then
                                                theLSOScreen1.sclX = newScreenXScale
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.sclY <> newScreenYScale Then
                                                theLSOScreen1.sclY = newScreenYScale
                                                updateScreenData = True
                                            End If

                                            If theLSOScreen1.boundswidth <> theWinScreen.Bounds.Width Then
                                                theLSOScreen1.boundswidth = theWinScreen.Bounds.Width
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.boundsheight <> theWinScreen.Bounds.Height Then
                                                theLSOScreen1.boundsheight = theWinScreen.Bounds.Height
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.primary <> theWinScreen.Primary Then
                                                theLSOScreen1.primary = theWinScreen.Primary
                                                updateScreenData = True
                                            End If
                                            If theLSOScreen1.id <> theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7) Then
                                                theLSOScreen1.id = theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7)
                                                updateScreenData = True
                                            End If
                                        End If

                                    Next
                                End If

                                ' Adjust-fullscreen mode sizes the window to the combined area
                                ' plus the display's right and bottom adjustments. For example,
                                ' width 3840 with rightadjustfs 10 gives 3850. The origin is then
                                ' shifted by the left and top adjustments.
                                If Me.Player.UseAdjustFullScreen Then
                                    ' hier Beginn winscreens adjust fullscreen Mode

                                    maxWidthWorkScreens += theDisplay.rightadjustfs
                                    maxHeightWorkScreens += theDisplay.bottomadjustfs
                                    Me.Size = New System.Drawing.Size(maxWidthWorkScreens, maxHeightWorkScreens)
                                    Me.DisplaysWidth = Me.Size.Width
                                    Me.DisplaysHeight = Me.Size.Height
                                    ' Stacked: x is leftadjustfs alone and y is the smallest top
                                    ' edge plus topadjustfs. Side by side: x is the smallest left
                                    ' edge plus leftadjustfs and y is topadjustfs alone.
                                    If SetWinFullScreen Then
                                        newScreenPoint = New System.Drawing.Point(theDisplay.leftadjustfs, newScreenformatY + theDisplay.topadjustfs)
                                    Else
                                        newScreenPoint = New System.Drawing.Point(newScreenformatX + theDisplay.leftadjustfs, theDisplay.topadjustfs)
                                    End If
                                    Me.Location = newScreenPoint
                                Else
                                    ' hier Beginn winscreens bounds Mode

                                    Dim minBoundsX As Integer = Integer.MaxValue
                                    ' Bounds mode does not use the combined area. It places the
                                    ' window at the player's own TopLeftX/TopLeftY with its own
                                    ' Width/Height, measured from the smallest Bounds X and Y over
                                    ' every Windows screen, not just the group's monitors.
                                    Dim minBoundsY As Integer = Integer.MaxValue
                                    For Each element In screens
                                        If element.Bounds.X > minBoundsX Then
                                            minBoundsX = minBoundsX
                                        Else
                                            minBoundsX = element.Bounds.X
                                        End If
                                        If element.Bounds.Y > minBoundsY Then
                                            minBoundsY = minBoundsY
                                        Else
                                            minBoundsY = element.Bounds.Y
                                        End If
                                    Next
                                    ' For example, screens at X -1920 and X 0, both at Y 0, with
                                    ' TopLeftX 100 and TopLeftY 50, put the window at (-1820, 50).
                                    Me.Location = New Point(Player.TopLeftX + minBoundsX, Player.TopLeftY + minBoundsY)
                                    Me.Size = New System.Drawing.Size(Me.Player.Width, Me.Player.Height)
                                    Me.DisplaysWidth = Me.Size.Width
                                    Me.DisplaysHeight = Me.Size.Height
                                End If

                            End If
                            ' Applied whenever at least one group monitor is live, including
                            ' Windows fullscreen mode with several monitors.
                            Me.TopMost = True
                            Me.BringToFront()
                        Else
                            ' None of the group's monitors is live. findScreens selects the
                            ' recovery path that looks for other attached monitors to use.
                            findScreens = True
                            WriteError("SetCosScreens: gibt keinen Screen der von Windows erkannt wurde und active ist und für den Player definiert wurde --> gibt es einen anderen Bildschirm, der active ist und für keinen Player definiert wurde?")
                            ' Candidates are device records with a non-empty DisplayName and the
                            ' AttachedToDesktop flag, regardless of GroupHW.
                            Dim availableScreens = displayscreens.FindAll(Function(x) Not String.IsNullOrEmpty(x.DisplayName) AndAlso x.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop))

                            ' With several players, a candidate is dropped when its DisplayName
                            ' contains any GroupHW piece of another player's display. With a
                            ' single player every candidate is kept.
                            If availableScreens?.Count > 0 Then

                                ' there is at least one available screen - but which is not used by the Player - looks for other players with different groups and use the display
                                If ConfigData.players.Count > 1 Then
                                    Dim otherPlayers = ConfigData.players.FindAll(Function(x) x.display IsNot Player.display)
                                    If otherPlayers.Count > 0 Then
                                        For Each availableScreen In availableScreens
                                            Dim screenInUse = False
                                            For Each otherPlayer In otherPlayers

                                                ' A player whose display entry is missing or has an
                                                ' empty GroupHW claims no monitor.
                                                Dim otherDisplay = ConfigData.displays.Find(Function(x) x.name = otherPlayer.display)
                                                If otherDisplay IsNot Nothing AndAlso Not String.IsNullOrEmpty(otherDisplay.GroupHW) Then

                                                    Dim otherGroupList = otherDisplay.GroupHW.Split(",").ToList
                                                    If otherGroupList?.Count > 0 Then
                                                        For Each otherGroup In otherGroupList
                                                            ' The claim test is a case-sensitive substring check
                                                            ' of the candidate's DisplayName against each
                                                            ' GroupHW piece.
                                                            If availableScreen.DisplayName.Contains(otherGroup) Then
                                                                screenInUse = True
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                                If screenInUse Then Exit For
                                            Next
                                            ' A candidate is added only after every other player
                                            ' has been checked; the Exit For statements stop at
                                            ' the first claim found.
                                            If screenInUse = False Then AvailableDisplayScreens.Add(availableScreen)
                                        Next
                                    End If
                                Else
                                    For Each availableScreen In availableScreens
                                        AvailableDisplayScreens.Add(availableScreen)
                                    Next
                                End If
                            End If
                            ' NoCorrectScreensFound is set only when free monitors remain, so the
                            ' recovery section runs. With none left, this pass writes only the log
                            ' entry and does not move the window.
                            If AvailableDisplayScreens.Count > 0 Then
                                WriteError("SetCosScreens: physikalische und active Screens gefunden, die nicht von anderen Playern, falls vorhanden, benutzt werden.")
                                NoCorrectScreensFound = True
                            Else
                                WriteError("SetCosScreens: Keine physikalischen und active Screens gefunden, die nicht von anderen Playern, falls vorhanden, benutzt werden.")
                            End If
                        End If
                    Else
                        ' The display entry exists but lists no monitors. Recovery then runs with
                        ' findScreens false and NoCorrectDisplayFound false, so this same display
                        ' entry receives the new GroupHW later.
                        WriteError($"SetCosScreens: In der Konfigdatei {ConfigFile} ist beim Display mit dem Namen {theDisplay.name} der Parameter GroupHW null oder leer")
                        NoCorrectScreensFound = True

                    End If

                Else
                    ' Unknown display name: recovery will add a new display entry and point the
                    ' player at it.
                    WriteError($"SetCosScreens: In der Konfigdatei {ConfigFile} gibt es keinen Display mit dem Namen {Player.display}")
                    NoCorrectScreensFound = True
                    NoCorrectDisplayFound = True

                End If

            Else
                WriteError($"SetCosScreens: In der Konfigdatei {ConfigFile} ist der Parameter display null oder leer")
                NoCorrectScreensFound = True
                NoCorrectDisplayFound = True
            End If

            Dim updateConfigData As Boolean = False

            ' The running assembly's file version is stamped into ConfigData.playertype. A missing
            ' or different value marks the config for rewriting.
            Dim aVersionInfo As FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

            ' A Nothing playertype makes ?.ToLower return Nothing, which VB string comparison
            ' treats as an empty string. The test is then true and the new value is written.
            If ConfigData.playertype?.ToLower <> $"cosplayer v{aVersionInfo.FileVersion}" Then
                ConfigData.playertype = $"cosPlayer V{aVersionInfo.FileVersion}"
                updateConfigData = True
            End If

            ' Recovery section. With findScreens the group's monitors are all gone but free
            ' monitors exist; without it the display entry or its GroupHW is missing. Both paths
            ' set updateConfigData once they have picked monitors.
            If NoCorrectScreensFound Then
                If findScreens Then
                    If AvailableDisplayScreens.Count > 0 Then

                        Dim availableDisplayName = ConfigData.displays.Find(Function(x) x.name = Player.display)
                        If availableDisplayName IsNot Nothing Then
                            ' there is a display in the configuration
                            If Not String.IsNullOrEmpty(availableDisplayName.GroupHW) Then

                                ' and the display has a GroupHW Definition with one screen
                                Dim specifiedAvailableScreens = availableDisplayName.GroupHW.Split(",").ToList
                                ' Only a single-monitor group is rebuilt. With more pieces it
                                ' cannot be inferred whether the monitors are stacked or side by
                                ' side, so only an error is logged.
                                If specifiedAvailableScreens?.Count = 1 Then

                                    Dim currentLSOScreen As hwscreen = Nothing
                                    Dim defaultavailableDisplayScreen As Resolution.DISPLAY_DEVICE
                                    ' "dummy" marks that no primary candidate has been found yet.
                                    ' The loop replaces the whole record as soon as a candidate's
                                    ' stored entry has primary set.
                                    defaultavailableDisplayScreen.DisplayName = "dummy"
                                    For Each availableDisplayScreen In AvailableDisplayScreens
                                        currentLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.name = availableDisplayScreen.DisplayName)
                                        If currentLSOScreen Is Nothing Then
                                            currentLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.DisplayName = availableDisplayScreen.DisplayName)
                                        End If
                                        ' currentLSOScreen?.primary is Nothing when no entry
                                        ' exists, which If treats as false, so the search goes on.
                                        If currentLSOScreen?.primary Then
                                            defaultavailableDisplayScreen = availableDisplayScreen
                                            Exit For
                                        End If
                                    Next
                                    If defaultavailableDisplayScreen.DisplayName = "dummy" Then
                                        ' No primary among the candidates, so the first one is
                                        ' taken. Its entry is looked up again, by either key in
                                        ' one pass, because after the loop currentLSOScreen holds
                                        ' the last candidate's entry.
                                        defaultavailableDisplayScreen = AvailableDisplayScreens(0)
                                        currentLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.name = defaultavailableDisplayScreen.DisplayName OrElse x.DisplayName = defaultavailableDisplayScreen.DisplayName)
                                    End If

                                    ' define primary Screen in displays

                                    Dim defaultAvailableScreenResolution As System.Drawing.Size
                                    Dim defaultavailableScreenXScale As Single
                                    Dim defaultavailableScreenYScale As Single

                                    Dim winScreens = Screen.AllScreens.ToList
                                    ' The monitor number after "display" links the device record
                                    ' to the Windows Screen; for example, \\.\DISPLAY3 on both
                                    ' sides gives "3".
                                    Dim newGroup = defaultavailableDisplayScreen.DisplayName.Substring(defaultavailableDisplayScreen.DisplayName.ToLower.IndexOf("display") + 7)
                                    Dim currentwinscreen = winScreens.Find(Function(x) x.DeviceName.Substring(x.DeviceName.ToLower.IndexOf("display") + 7) = newGroup)
                                    ' The entry is refreshed only when both the Windows screen and
                                    ' a stored entry exist. Here every field is overwritten and
                                    ' updateScreenData is set without comparing.
                                    If currentwinscreen IsNot Nothing AndAlso currentLSOScreen IsNot Nothing Then
                                        updateScreenData = True
                                        getRealScreenData(currentwinscreen, defaultAvailableScreenResolution, defaultavailableScreenXScale, defaultavailableScreenYScale)

                                        currentLSOScreen.boundswidth = currentwinscreen.Bounds.Width
                                        currentLSOScreen.boundsheight = currentwinscreen.Bounds.Height

                                        currentLSOScreen.sclX = defaultavailableScreenXScale
                                        currentLSOScreen.sclY = defaultavailableScreenYScale
                                        currentLSOScreen.primary = currentwinscreen.Primary

                                        currentLSOScreen.id = currentwinscreen.DeviceName.Substring(currentwinscreen.DeviceName.ToLower.IndexOf("display") + 7)

                                    End If

                                    ' Primary monitor: the form is maximized, and GroupHW becomes
                                    ' the bare number, such as "3", which later matches DeviceName
                                    ' by substring.
                                    If currentwinscreen?.Primary Then
                                        Me.WindowState = FormWindowState.Maximized
                                        availableDisplayName.GroupHW = defaultavailableDisplayScreen.DisplayName.Substring(defaultavailableDisplayScreen.DisplayName.ToLower.IndexOf("display") + 7)
                                        WriteError($"SetCosScreens makeNewScreenConfig --> verwende Primary Bildschirm {defaultavailableDisplayScreen.DisplayName} im Windows Fullscreen Modus")
                                    Else
                                        ' hier Beginn winscreens number = 1, not Primary, not winfullscreen mode
                                        Dim newScreenPoint As System.Drawing.Point

                                        ' Secondary monitor: the stored x, y and size are
                                        ' preferred. Otherwise Bounds are multiplied by the
                                        ' monitor's scale factors and the real resolution gives
                                        ' the size. With neither, only an error is logged.
                                        If currentLSOScreen IsNot Nothing Then
                                            newScreenPoint = New System.Drawing.Point(currentLSOScreen.x, currentLSOScreen.y)
                                            Me.Size = New System.Drawing.Size(currentLSOScreen.width, currentLSOScreen.height)
                                        Else
                                            If currentwinscreen IsNot Nothing Then
                                                ' For example, Bounds X 1920 with an X scale of 1.25
                                                ' gives CInt(2400) = 2400.
                                                newScreenPoint = New System.Drawing.Point(CInt(currentwinscreen.Bounds.X * defaultavailableScreenXScale), CInt(currentwinscreen.Bounds.Y * defaultavailableScreenYScale))
                                                Me.Size = New System.Drawing.Size(defaultAvailableScreenResolution.Width, defaultAvailableScreenResolution.Height)
                                            Else
                                                WriteError($"SetCosScreens makeNewScreenConfig --> theLSOScreen und theWinScreen is null für Bildschirm {defaultavailableDisplayScreen.DisplayName} im Bound Modus Single Screen")
                                            End If
                                        End If
                                        Me.Location = newScreenPoint

                                        availableDisplayName.GroupHW = defaultavailableDisplayScreen.DisplayName.Substring(defaultavailableDisplayScreen.DisplayName.ToLower.IndexOf("display") + 7)
                                        WriteError($"SetCosScreens makeNewScreenConfig --> verwende Bildschirm {defaultavailableDisplayScreen.DisplayName} im Bound Modus Single Screen")

                                    End If

                                    ' Set after both branches so that the changed GroupHW is saved
                                    ' to the config file.
                                    updateConfigData = True

                                Else
                                    ' mindestens mehr als ein screen in display.GroupHW --> dann ist es schwierig als verwendbaren Screen zu finden, denn mehr als ein Bildschirm sollen in dem Szenario gebündelt werden. --> Position der Bildschirme? Bildschirme nebeneinander (dann quermodus) Bildschirme übereinander (dann Hochformat)
                                    WriteError("SetCosScreens makeNewScreenConfig: In der Player Display Konfiguration sind mehrere Displays definiert --> keine neue Konfig, da eine eindeutige Konfiguration nicht machbar (Displays nicht nebeneinander, etc... --> nicht tun")
                                End If
                            Else
                                ' kein GroupHW in display.group vorhanden --> andere Geräte dürfen nicht in der Konfiguration vorhanden sein... also Abbruch
                            End If
                        Else
                            ' es gibt keine displayconfiguration in der Config --> geht nicht. Abbruch
                        End If
                    End If
                Else
                    ' es gibt Screens, die angeschlossen sind und vom Player genutzt werden sollten --> prüfen ob ein Bildschirm mehr als Group angeschlossen ist
                    Dim newDisplayScreens As List(Of hwscreen) = configLSOScreens.allScreens.FindAll(Function(x) Screen.AllScreens.Any(Function(s) s.DeviceName.Contains(x.name)))
                    ' Candidates on this path are stored screen entries whose name appears inside
                    ' a current Windows DeviceName. They are then filtered against other players'
                    ' GroupHW with the same substring rule. This player's own display is missing
                    ' or has no GroupHW here, so it claims nothing.
                    Dim availableLSODisplayScreens As New List(Of hwscreen)
                    If newDisplayScreens?.Count > 0 Then
                        'Angegebene Screens nicht in Nutzung von anderen Playern
                        If ConfigData.players.Count > 1 Then
                            For Each lsoScreen In newDisplayScreens
                                Dim screenInUse = False
                                For Each otherPlayer In ConfigData.players

                                    Dim otherDisplay = ConfigData.displays.Find(Function(x) x.name = otherPlayer.display)
                                    If otherDisplay IsNot Nothing AndAlso Not String.IsNullOrEmpty(otherDisplay.GroupHW) Then
                                        Dim otherGroupList = otherDisplay.GroupHW.Split(",").ToList
                                        If otherGroupList?.Count > 0 Then
                                            For Each otherGroup In otherGroupList
                                                ' Case-sensitive substring test of the entry name
                                                ' against each GroupHW piece.
                                                If lsoScreen.name.Contains(otherGroup) Then
                                                    screenInUse = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                    If screenInUse Then Exit For
                                Next
                                ' wenn screen keinem anderen Player zugeordnet ist, dann in die neue liste aufnehmen
                                If screenInUse = False Then
                                    availableLSODisplayScreens.Add(lsoScreen)
                                End If
                            Next
                        Else
                            For Each lsoScreen In newDisplayScreens
                                availableLSODisplayScreens.Add(lsoScreen)
                            Next
                        End If
                    End If

                    ' At least one free stored screen exists. The window is laid out from the free
                    ' screens, and the choice is recorded as GroupHW.
                    If availableLSODisplayScreens?.Count > 0 Then
                        ' es gibt mindestens einen verfügbaren Screen, der nicht von anderen Playern genutzt wird

                        Dim theAvailableScreen As String = ""
                        ' defaultScreens stays Nothing for a single monitor, which leaves
                        ' GroupFormat empty later. With several monitors it picks stacked (True)
                        ' or side by side (False).
                        Dim defaultScreens As Boolean? = Nothing

                        Me.WindowState = FormWindowState.Normal
                        Me.FormBorderStyle = FormBorderStyle.None

                        Dim winScreens = Screen.AllScreens.ToList
                        If availableLSODisplayScreens.Count = 1 Then
                            ' nur ein Screen in Nutzung
                            Dim singleScreenResolution As System.Drawing.Size
                            Dim singleScreenXScale As Single
                            Dim singleScreenYScale As Single

                            ' A single monitor switches the player to Windows fullscreen mode;
                            ' this is only changed in memory here.
                            Me.Player.UseWinFullScreen = True
                            Dim workScreen As hwscreen = availableLSODisplayScreens(0)

                            Dim theLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.name = workScreen.name)
                            If theLSOScreen Is Nothing Then
                                theLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.DisplayName = workScreen.name)
                            End If

                            ' theAvailableScreen is the monitor number after "display", and it
                            ' becomes the GroupHW value.
                            theAvailableScreen = workScreen.name.Substring(workScreen.name.ToLower.IndexOf("display") + 7)
                            Dim theWinScreen = winScreens.Find(Function(x) x.DeviceName.Substring(x.DeviceName.ToLower.IndexOf("display") + 7) = theAvailableScreen)
                            ' The entry is refreshed without comparing whenever both the Windows
                            ' screen and the stored entry are found.
                            If theWinScreen IsNot Nothing AndAlso theLSOScreen IsNot Nothing Then
                                updateScreenData = True
                                getRealScreenData(theWinScreen, singleScreenResolution, singleScreenXScale, singleScreenYScale)

                                theLSOScreen.boundswidth = theWinScreen.Bounds.Width
                                theLSOScreen.boundsheight = theWinScreen.Bounds.Height
                                theLSOScreen.sclX = singleScreenXScale
                                theLSOScreen.sclY = singleScreenYScale
                                theLSOScreen.primary = theWinScreen.Primary
                                theLSOScreen.id = theWinScreen.DeviceName.Substring(theWinScreen.DeviceName.ToLower.IndexOf("display") + 7)
                            End If

                            ' The stored primary flag decides the placement: maximize on the
                            ' primary monitor, otherwise use the stored entry or the scaled
                            ' Bounds.
                            If workScreen?.primary Then
                                Me.WindowState = FormWindowState.Maximized
                                WriteError($"SetCosScreens makeNewScreenConfig --> verwende Primary Bildschirm {workScreen.name} im Windows Fullscreen Modus")
                            Else
                                Dim newScreenPoint As System.Drawing.Point
                                If theLSOScreen IsNot Nothing Then
                                    newScreenPoint = New System.Drawing.Point(theLSOScreen.x, theLSOScreen.y)
                                    Me.Size = New System.Drawing.Size(theLSOScreen.width, theLSOScreen.height)
                                ElseIf theWinScreen IsNot Nothing Then
                                    ' Scaled Bounds origin with the real resolution as size, as in
                                    ' the findScreens path.
                                    newScreenPoint = New System.Drawing.Point(CInt(theWinScreen.Bounds.X * singleScreenXScale), CInt(theWinScreen.Bounds.Y * singleScreenYScale))
                                    Me.Size = New System.Drawing.Size(singleScreenResolution.Width, singleScreenResolution.Height)
                                Else
                                    WriteError($"SetCosScreens makeNewScreenConfig --> theLSOScreen und theWinScreen is null für Bildschirm {workScreen.name} im Bound Modus Single Screen")
                                End If
                                Me.Location = newScreenPoint
                                WriteError($"SetCosScreens makeNewScreenConfig --> verwende Bildschirm {workScreen.name} im Bound Modus Single Screen")
                            End If
                        Else
                            'Alle gefundenen Screens, Berechnung der Größe und Location wird für die in LSOScreens gefundenen Daten gemacht. Falls es die in LSOScreens nicht gibt, dann wird dessen ScreenData von WinScreen gemacht.
                            Dim maxHeightWorkScreens = 0
                            Dim maxWidthWorkScreens = 0
                            Dim aggregatedScreenX = 0
                            Dim aggregatedScreenY = 0

                            ' Stacked is chosen only when every candidate's stored x is 0; any
                            ' non-zero x means side by side. For example, x values 0 and 0 give
                            ' stacked, while 0 and 1920 give side by side.
                            defaultScreens = True
                            For Each workScreen In availableLSODisplayScreens
                                If workScreen.x <> 0 Then
                                    defaultScreens = False
                                    Exit For
                                End If
                            Next

                            If defaultScreens Then
                                Dim hochScreenResolution As System.Drawing.Size
                                Dim hochScreenXScale As Single
                                Dim hochScreenYScale As Single

                                ' Same aggregation as the configured stacked layout, except that
                                ' entries are refreshed without comparing and a candidate with
                                ' neither an entry nor a Windows screen is skipped with a log
                                ' line.
                                maxWidthWorkScreens = Integer.MaxValue

                                For i As Integer = 0 To availableLSODisplayScreens.Count - 1
                                    ' hier Beginn winscreens number > 0, hochformat, winfullscreen mode

                                    Dim theLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.name = availableLSODisplayScreens(i).name)
                                    If theLSOScreen Is Nothing Then
                                        theLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.DisplayName = availableLSODisplayScreens(i).name)
                                    End If

                                    Dim workScreenString As String = availableLSODisplayScreens(i).name.Substring(availableLSODisplayScreens(i).name.ToLower.IndexOf("display") + 7)
                                    Dim theWinScreen1 = winScreens.Find(Function(x) x.DeviceName.Substring(x.DeviceName.ToLower.IndexOf("display") + 7) = workScreenString)
                                    If theWinScreen1 IsNot Nothing And theLSOScreen IsNot Nothing Then
                                        updateScreenData = True
                                        ' Get the real screen resolution of the monitor
                                        Call getRealScreenData(theWinScreen1, hochScreenResolution, hochScreenXScale, hochScreenYScale)
                                        'Hier beginn screendaten von theWinScreen1 nach theLSOScreen kopieren
                                        theLSOScreen.boundswidth = theWinScreen1.Bounds.Width
                                        theLSOScreen.boundsheight = theWinScreen1.Bounds.Height
                                        theLSOScreen.sclX = hochScreenXScale
                                        theLSOScreen.sclY = hochScreenYScale
                                        theLSOScreen.primary = theWinScreen1.Primary
                                        theLSOScreen.id = theWinScreen1.DeviceName.Substring(theWinScreen1.DeviceName.ToLower.IndexOf("display") + 7)
                                    End If

                                    'Logik Änderung 20240409
                                    If theLSOScreen IsNot Nothing Then
                                        ' The first candidate seeds the top edge; later ones lower
                                        ' it when smaller, while heights are summed and the
                                        ' smallest width is kept.
                                        If i = 0 Then aggregatedScreenY = theLSOScreen.y
                                        aggregatedScreenY = If(theLSOScreen.y <= aggregatedScreenY, theLSOScreen.y, aggregatedScreenY)
                                        maxHeightWorkScreens += theLSOScreen.height
                                        maxWidthWorkScreens = If(theLSOScreen.width <= maxWidthWorkScreens, theLSOScreen.width, maxWidthWorkScreens)
                                    ElseIf theWinScreen1 IsNot Nothing Then
                                        If i = 0 Then aggregatedScreenY = CInt(theWinScreen1.WorkingArea.Location.Y * hochScreenYScale)
                                        aggregatedScreenY = If(CInt(theWinScreen1.WorkingArea.Location.Y * hochScreenYScale) > aggregatedScreenY, aggregatedScreenY, CInt(theWinScreen1.WorkingArea.Location.Y * hochScreenYScale))
                                        maxHeightWorkScreens += hochScreenResolution.Height
                                        maxWidthWorkScreens = If(hochScreenResolution.Width <= maxWidthWorkScreens, hochScreenResolution.Width, maxWidthWorkScreens)
                                    Else
                                        ' es gibt kein Theoretischen Screen also auch kein vom WIN Screen gewonnene Daten
                                        WriteError($"SetCosScreens makeNewScreenConfig --> theLSOScreen und theWinScreen is null für Bildschirm {availableLSODisplayScreens(i).name} im Bound Modus Multi Screen")
                                    End If
                                Next
                            Else
                                ' Y muss gefunden werden
                                Dim querScreenResolution As System.Drawing.Size
                                Dim querScreenXScale As Single
                                Dim querScreenYScale As Single

                                ' Side-by-side aggregation: widths are summed, and the smallest
                                ' height and smallest left edge are kept.
                                maxHeightWorkScreens = Integer.MaxValue
                                For i As Integer = 0 To availableLSODisplayScreens.Count - 1
                                    ' hier Beginn winscreens number > 0, query-format, winfullscreen mode

                                    Dim theLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.name = availableLSODisplayScreens(i).name)
                                    If theLSOScreen Is Nothing Then
                                        theLSOScreen = configLSOScreens.allScreens.Find(Function(x) x.DisplayName = availableLSODisplayScreens(i).name)
                                    End If

                                    Dim workScreenString As String = availableLSODisplayScreens(i).name.Substring(availableLSODisplayScreens(i).name.ToLower.IndexOf("display") + 7)
                                    Dim theWinScreen1 = winScreens.Find(Function(x) x.DeviceName.Substring(x.DeviceName.ToLower.IndexOf("display") + 7) = workScreenString)
                                    If theWinScreen1 IsNot Nothing And theLSOScreen IsNot Nothing Then
                                        updateScreenData = True
                                        ' Get the real screen resolution of the monitor
                                        Call getRealScreenData(theWinScreen1, querScreenResolution, querScreenXScale, querScreenYScale)

                                        'Hier beginn screendaten von theWinScreen1 nach theLSOScreen kopieren
                                        theLSOScreen.boundswidth = theWinScreen1.Bounds.Width
                                        theLSOScreen.boundsheight = theWinScreen1.Bounds.Height
                                        theLSOScreen.sclX = querScreenXScale
                                        theLSOScreen.sclY = querScreenYScale
                                        theLSOScreen.primary = theWinScreen1.Primary
                                        theLSOScreen.id = theWinScreen1.DeviceName.Substring(theWinScreen1.DeviceName.ToLower.IndexOf("display") + 7)
                                    End If

                                    'Logik Änderung 20240409
                                    If theLSOScreen IsNot Nothing Then
                                        ' The first candidate seeds the left edge; later ones
                                        ' lower it when smaller.
                                        If i = 0 Then aggregatedScreenX = theLSOScreen.x
                                        aggregatedScreenX = If(theLSOScreen.x <= aggregatedScreenX, theLSOScreen.x, aggregatedScreenX)
                                        maxHeightWorkScreens = If(theLSOScreen.height <= maxHeightWorkScreens, theLSOScreen.height, maxHeightWorkScreens)
                                        maxWidthWorkScreens += theLSOScreen.width
                                    ElseIf theWinScreen1 IsNot Nothing Then
                                        If i = 0 Then aggregatedScreenX = CInt(theWinScreen1.WorkingArea.Location.X * querScreenXScale)
                                        aggregatedScreenX = If(theWinScreen1.WorkingArea.Location.X > aggregatedScreenX, aggregatedScreenX, theWinScreen1.WorkingArea.Location.X)
                                        maxHeightWorkScreens = If(querScreenResolution.Height <= maxHeightWorkScreens, querScreenResolution.Height, maxHeightWorkScreens)
                                        maxWidthWorkScreens += querScreenResolution.Width
                                    Else
                                        ' es gibt kein Theoretischen Screen also auch kein vom WIN Screen gewonnene Daten
                                        WriteError($"SetCosScreens makeNewScreenConfig --> theLSOScreen und theWinScreen is null für Bildschirm {availableLSODisplayScreens(i).name} im Bound Modus Multi Screen")
                                    End If

                                Next
                            End If

                            ' Several monitors always switch to adjust-fullscreen mode in memory.
                            ' The window takes the combined size with no adjust offsets: at x 0
                            ' and the smallest top edge when stacked, or at the smallest left edge
                            ' and y 0 when side by side.
                            Me.Player.UseWinFullScreen = False
                            Me.Player.UseAdjustFullScreen = True
                            Me.Size = New System.Drawing.Size(maxWidthWorkScreens, maxHeightWorkScreens)
                            Dim aLocation As System.Drawing.Point
                            If defaultScreens = True Then
                                aLocation = New System.Drawing.Point(0, aggregatedScreenY)
                            Else
                                aLocation = New System.Drawing.Point(aggregatedScreenX, 0)
                            End If

                            Me.Location = aLocation

                            Dim aDisplayGroupList As New List(Of String)
                            ' GroupHW becomes the monitor numbers joined by commas; for example,
                            ' entries for DISPLAY1 and DISPLAY2 give "1,2".
                            For Each availableScreen In availableLSODisplayScreens
                                aDisplayGroupList.Add(availableScreen.name.Substring(availableScreen.name.ToLower.IndexOf("display") + 7))
                            Next

                            theAvailableScreen = Join(aDisplayGroupList.ToArray, ",")
                            WriteError($"SetCosScreens makeNewScreenConfig --> verwende {theAvailableScreen} als GroupHW im Adjust Fullscreen Modus")

                        End If

                        ' GroupFormat follows defaultScreens: "hochformat" for stacked,
                        ' "querformat" for side by side, and empty for a single monitor.
                        Dim newDisplayGroupFormat As String = ""
                        If defaultScreens IsNot Nothing Then

                            If defaultScreens = True Then
                                newDisplayGroupFormat = "hochformat"
                            Else
                                newDisplayGroupFormat = "querformat"
                            End If
                        End If

                        ' No display entry exists, so a new one is added and the player is pointed
                        ' at it. With several players, the first unused name from group0 to
                        ' group1000 is taken; with one player, group0 is used without checking. If
                        ' all 1001 names are taken, nothing is added.
                        If NoCorrectDisplayFound Then   ' there is no selected display in Config file
                            Dim newDisplayNumber As String = "group0"
                            Dim displayNumberFound As Boolean = False
                            If ConfigData.players.Count > 1 Then
                                For i As Integer = 0 To 1000
                                    Dim newDisplayNumberString = "group" & i.ToString
                                    If ConfigData.displays.Find(Function(x) x.name = newDisplayNumberString) Is Nothing Then
                                        newDisplayNumber = newDisplayNumberString
                                        displayNumberFound = True
                                        Exit For
                                    End If
                                Next
                            Else
                                '1 Player, also group0 ist unkritisch
                                displayNumberFound = True
                            End If
                            If displayNumberFound Then
                                Dim newDisplay = New display With
                                            {
                                            .GroupHW = theAvailableScreen,
                                            .name = newDisplayNumber,
                                            .GroupFormat = newDisplayGroupFormat
                                            }
                                ConfigData.displays.Add(newDisplay)
                                Me.Player.display = newDisplayNumber
                                WriteError($"SetCosScreens makeNewScreenConfig --> verwende {newDisplayNumber} als GroupName")
                            End If
                        Else
                            ' On this path theDisplay is the existing entry whose GroupHW was
                            ' empty, so it is not Nothing and it receives the new list.
                            theDisplay.GroupHW = theAvailableScreen
                        End If

                        Me.TopMost = True
                        Me.BringToFront()
                        ' The config is always rewritten on this path, because GroupHW changed or
                        ' a new display entry was added.
                        updateConfigData = True

                    End If
                End If
            End If

            ' Write screens back from theLSOScreens to File

            If updateScreenData AndAlso Me.Player.EnumDisplays Then
                ' There is no display or the Grouphw screens is defined in config, now write the attached screen data

                Dim serializeSettings As JsonSerializerSettings

                ' The screen file is rewritten only when an entry changed and enumeration is
                ' allowed. Null values are written out and the JSON is indented.
                serializeSettings = New JsonSerializerSettings With {
                    .NullValueHandling = NullValueHandling.Include,
                    .Formatting = Formatting.Indented
                    }

                JsonScreens = JsonConvert.SerializeObject(configLSOScreens, serializeSettings)

                ' Before overwriting, the current file is copied to a backup named after it with
                ' an underscore and a year-month-day-hour-minute-second stamp. A second rewrite
                ' within the same second overwrites that backup.
                Dim screensBackupFile As String = $"{ScreensFile}_{DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss")}"
                If File.Exists(ScreensFile) Then
                    File.Copy(ScreensFile, screensBackupFile, True)
                End If

                ' --> Datei bereits vorhanden und überschreiben
                If File.Exists(ScreensFile & ".save") Then
                    ' The old .save copy is deleted first because the two-argument File.Move
                    ' throws when the target exists. The current file then becomes .save, which
                    ' leaves one previous copy plus the timestamped backups.
                    File.Delete(ScreensFile & ".save")
                End If

                If File.Exists(ScreensFile) Then
                    File.Move(ScreensFile, ScreensFile & ".save")
                End If

                ' Written after the move, so if this write fails, the previous version is still
                ' available as .save.
                File.WriteAllText(ScreensFile, JsonScreens)

                'Screens in CD eintragen
                If upload AndAlso Me.Player.loadurl.ToLower.StartsWith("https://cdpo") = False Then
                    ' Upload happens only when upload is true, the load URL does not start with
                    ' the prefix in the condition above, and did is not empty.
                    If Not String.IsNullOrEmpty(did) Then

                        ' The client and the response are disposed in Finally whether or not the
                        ' post succeeds.
                        Dim FileManagementClient = GetHTTPClient()
                        Dim response = New HttpResponseMessage()
                        Dim getRespError = False

                        Try
                            Dim sitename As Uri = Nothing

                            ' Nothing is sent when loadurl is not an absolute URI, and no error
                            ' status is recorded then.
                            If Uri.TryCreate(Player.loadurl, UriKind.Absolute, sitename) Then

                                ' A JWT is fetched only when none is held yet; it is sent in the
                                ' hash field of the body.
                                If String.IsNullOrEmpty(jwt) Then Await GetJWT()

                                Dim userData = New WebData With {
                                .RSSFeedPath = "devices/vp/" & did,
                                .RSSFeedName = "screens.json",
                                .XML = JsonScreens,
                                .UserID = did,
                                .Customer = Customer,
                                .hash = jwt
                                }

                                ' Wrapping the data in an ExpandoObject produces a body of the
                                ' form {"UploadData": {...}}, serialized with the same settings as
                                ' the file.
                                Dim xObject As Object = New System.Dynamic.ExpandoObject()
                                xObject.UploadData = userData
                                Dim uploadstr As String = JsonConvert.SerializeObject(xObject, serializeSettings)

                                response = Await FileManagementClient.PostAsync($"{CustomerUrl}/FileManagement.svc/SaveStringInFile", New StringContent(uploadstr, Encoding.UTF8, "application/json")).ConfigureAwait(False)

                                If response.IsSuccessStatusCode Then
                                    Dim filelist = Await response.Content.ReadAsStringAsync.ConfigureAwait(False)
                                    Dim rs = JsonConvert.DeserializeObject(Of RespString)(filelist)
                                    ' Success requires a reply whose d field equals "true",
                                    ' ignoring case. Anything else, including a non-success HTTP
                                    ' status, is only written as a failed send and does not set
                                    ' getRespError.
                                    If Not String.IsNullOrEmpty(rs?.d) AndAlso rs.d.ToLower = "true" Then
                                        DebugWrite("SetCosScreens Upload screens.json", "erfolgreich gesendet.")
                                    Else
                                        DebugWrite("SetCosScreens Upload screens.json", "Fehler beim Senden")
                                    End If

                                Else
                                    ' Handle non-success status codes here
                                    DebugWrite("SetCosScreens Upload screens.json", "Fehler beim Senden")
                                End If
                            End If
                        Catch ex As Exception
                            ' Only exceptions set getRespError. The logged text adds the message
                            ' of the deepest inner exception, looking at most two levels down.
                            getRespError = True
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If ex.InnerException IsNot Nothing Then
                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                                Else
                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                                End If
                            End If

                        Finally
                            If FileManagementClient IsNot Nothing Then FileManagementClient.Dispose()
                            If response IsNot Nothing Then response.Dispose()
                        End Try

                        ' After the client has been disposed, a status record holding the local
                        ' time is reported through SendStatus2CD.
                        If getRespError Then
                            Dim statusCD = New DCRStatusJSON With {
                                .cr_error = "SetCosScreens Upload Screens.json Error",
                                .cr_errortimestamp = DateTime.Now.ToString
                                }
                            Await SendStatus2CD(statusCD)
                        End If
                    End If
                End If

            End If

            If updateConfigData Then

                Dim serializeSettings As JsonSerializerSettings

                ' The config version is raised before serializing, so both the saved file and the
                ' upload carry the new number.
                ConfigData.version += 1

                serializeSettings = New JsonSerializerSettings With {
                    .NullValueHandling = NullValueHandling.Include,
                    .Formatting = Formatting.Indented
                    }

                Dim configJSON As String = JsonConvert.SerializeObject(ConfigData, serializeSettings)

                ' Same backup, .save rotation and write order as for the screen file.
                Dim configBackupFile As String = $"{ConfigFile}_{DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss")}"
                If File.Exists(ConfigFile) Then
                    File.Copy(ConfigFile, configBackupFile, True)
                End If

                ' --> Datei bereits vorhanden und überschreiben
                If File.Exists(ConfigFile & ".save") Then
                    File.Delete(ConfigFile & ".save")
                End If

                If File.Exists(ConfigFile) Then
                    File.Move(ConfigFile, ConfigFile & ".save")
                End If

                File.WriteAllText(ConfigFile, configJSON)

                ' With upload set, the written config is pushed through ManageConfigFile to the
                ' device's config.json path under CustomerUrl.
                If upload Then
                    ' Mark as Startversion in cd database
                    Dim configURL As String

                    configURL = $"{CustomerUrl}/devices/vp/{did}/config.json"
                    Await ManageConfigFile("upload", configURL, "false", "false")

                End If

            End If
        Catch ex As Exception
            ' Outer handler: an exception anywhere above ends the pass here, so any file writes or
            ' uploads after the failing step do not happen.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try
    End Function

End Class
