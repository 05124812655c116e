' Reconciles the player's stored screen configuration, a JSON file at ScreensFile, with an
' optional cloud copy and with the displays Windows currently reports, then applies display modes
' and saves the result. The local file and the downloaded screens.json are parsed, and the copy
' with the higher version wins. A version of 0 rebuilds the whole screen list from hardware.
' Otherwise each attached display is matched to a stored entry, its mode list is refreshed when
' needed, and the Resolution helper changes or restores its settings. Each stored modeid is an
' index into a freshly numbered mode list, so every rebuild of a list is followed by a new modeid
' lookup. The file is rewritten at the end after a timestamped backup and a .save copy are made.
Imports System.IO
Imports System.Data
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports Microsoft.Web.WebView2.Core
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Net.Http

Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Security.Principal
Imports pellaVik


Partial Public Class VplayerF
    Inherits Form

    ''' <summary>
    ''' Runs the whole check in one pass: load, choose a version, scan or reconcile the screens,
    ''' apply modes, and persist. Exceptions inside the Try are logged through WriteError and not
    ''' rethrown, so a caller awaiting this task sees it complete even when nothing was written.
    ''' </summary>
    Private Async Function CheckSetScreensResolution() As Task
        ' Holds the parsed cloud configuration. It is declared outside the Try because the
        ' reconcile branches below compare local and cloud entries through it. It stays Nothing
        ' when there is no cloud data or the data cannot be parsed.
        Dim conf As ConfigScreens


        ' Both objects are disposed when the Using block ends, and that includes the exception
        ' cases, because the Try/Catch sits inside the block.
        Using client As HttpClient = GetHTTPClient(), response As New HttpResponseMessage()
            Try
                ' confNew is the configuration that is serialized and written at the end. Every
                ' branch of the version check below replaces it with confRead or conf.
                Dim confNew As ConfigScreens = New ConfigScreens
                Dim confRead As ConfigScreens = Nothing
                ' A missing file and a file that cannot be parsed are handled the same way. Each
                ' gives an empty ConfigScreens, so the version it carries comes from that type's
                ' defaults.
                If File.Exists(ScreensFile) Then
                    Dim myjson As String = File.ReadAllText(ScreensFile)
                    Try
                        confRead = JsonConvert.DeserializeObject(Of ConfigScreens)(myjson)
                    Catch ex As Exception
                        confRead = New ConfigScreens
                    End Try
                Else
                    confRead = New ConfigScreens
                End If
                Dim cloudConfig As String = ""
                ' The cloud copy is only fetched when loadurl does not start with this prefix
                ' (compared case-insensitively) and a device id is set. In every other case
                ' cloudConfig stays empty and the local copy is used.
                If Not Player.loadurl.ToLower.StartsWith("https://cdpo") Then
                    If Not String.IsNullOrEmpty(did) Then
                        Dim url As String = $"{CustomerUrl}/devices/vp/{did}/screens.json"
                        Try
                            ' A failed download is swallowed and leaves cloudConfig empty, which
                            ' routes the code to the local-only path. Because of
                            ' ConfigureAwait(False), everything after this await may run on a
                            ' thread-pool thread instead of the form's UI thread.
                            cloudConfig = Await client.GetStringAsync(url).ConfigureAwait(False)
                        Catch ex As Exception
                        End Try
                    End If
                End If
                ' conf is reset so that later checks of conf IsNot Nothing are true only when the
                ' cloud text parsed into an object.
                conf = Nothing
                If Not String.IsNullOrEmpty(cloudConfig) Then
                    Try
                        conf = JsonConvert.DeserializeObject(Of ConfigScreens)(cloudConfig)
                    Catch ex As Exception
                    End Try
                    If conf IsNot Nothing Then
                        ' The higher version wins and ties keep the local copy. For example, local
                        ' 3 and cloud 5 takes the cloud copy; local 5 and cloud 3, or local 4 and
                        ' cloud 4, keeps the local copy. ConfigScreens is a reference type, so
                        ' confNew becomes the same object as conf or confRead, not a copy of it.
                        If confRead.version < conf.version Then
                            confNew = conf
                            WriteError($"CheckSetScreensResolution: neuere Screens.Json in der Cloud gefunden. Cloud Version: {conf.version.ToString}, lokale Version: {confRead.version.ToString} --> downloaded und ersetzt")
                        ElseIf confRead.version = conf.version Then
                            confNew = confRead
                        ElseIf confRead.version > conf.version Then
                            confNew = confRead
                        End If
                        ' If either side has version 0, the chosen object is marked 0, which
                        ' forces the full hardware rescan below. Because confNew is the same
                        ' object as conf or confRead, this also changes that object's version.
                        If conf.version = 0 OrElse confRead.version = 0 Then
                            confNew.version = 0
                            WriteError($"CheckSetScreensResolution: Cloud oder lokale Version = 0. --> lokaler reset und rescan")
                        End If
                    Else
                        ' The cloud text was present but did not parse, so the local copy is used
                        ' as it is.
                        confNew = confRead
                    End If
                Else
                    confNew = confRead
                End If

                ' A single Resolution instance serves every query and change made in this run:
                ' enumerating devices, reading modes, reading current settings, and changing or
                ' restoring settings.
                Dim res As New Resolution
                ' Version 0 means a full rebuild. Stored screens are discarded and everything is
                ' read from the hardware. No display settings are changed on this path.
                If confNew.version = 0 Then


                    confNew.allScreens.Clear()
                    ' The version is bumped to 1 so the next run takes the reconcile path, unless
                    ' the cloud or the file resets it to 0 again.
                    confNew.version = 1
                    Dim screens As List(Of Resolution.DISPLAY_DEVICE) = res.GetScreensAndData()
                    For Each screen In screens
                        Dim neuScreen As New hwscreen
                        neuScreen.devicename = screen.DeviceName
                        neuScreen.devicestring = screen.DeviceString
                        neuScreen.deviceid = screen.DeviceID
                        neuScreen.name = screen.DisplayName
                        ' The id is whatever follows the first "display" in DisplayName, matched
                        ' case-insensitively. For example, a name ending in DISPLAY2 gives "2". If
                        ' "display" does not occur, IndexOf returns -1 and the substring starts at
                        ' index 6.
                        neuScreen.id = screen.DisplayName.Substring(screen.DisplayName.ToLower.IndexOf("display") + 7)
                        If screen.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop) Then
                            neuScreen.active = True
                        Else
                            neuScreen.active = False
                        End If
                        confNew.allScreens.Add(neuScreen)
                    Next


                    ' Only screens attached to the desktop get modes, orientation, position and
                    ' current settings. Detached screens are stored with an empty mode list, which
                    ' the reconcile path later refills when its list is found empty.
                    For Each screen In confNew.allScreens.Where(Function(x) x.active = True)
                        Dim modiList As List(Of Devmode) = res.GetDisplayModes(screen.name)
                        ' Modes are sorted by width, then frequency, then bit depth, all
                        ' descending. Height is not a sort key, and OrderBy is stable, so modes
                        ' with equal keys keep the order GetDisplayModes returned them in. For
                        ' example, 1920x1080@60, 1920x1080@50 and 1280x720@60 become ids 1, 2 and
                        ' 3.
                        Dim orderedModiList As IOrderedEnumerable(Of Devmode) =
                            modiList.OrderByDescending(Function(x) x.dmPelsWidth).ThenByDescending(Function(y) y.dmDisplayFrequency).ThenByDescending(Function(z) z.dmBitsPerPel)
                        Dim id As Integer = 1
                        For Each modi In orderedModiList
                            Dim neueMode As New deviceMode
                            ' Ids run from 1 in the sorted order. A stored modeid therefore only
                            ' means something against this exact list, and any rebuild of the list
                            ' renumbers it.
                            neueMode.id = id
                            neueMode.bitsperpel = modi.dmBitsPerPel
                            neueMode.flags = modi.dmDisplayFlags
                            neueMode.frequency = modi.dmDisplayFrequency
                            neueMode.width = modi.dmPelsWidth
                            neueMode.height = modi.dmPelsHeight
                            screen.devicemodi.Add(neueMode)
                            id += 1
                        Next

                        Dim orig_dev_data As Devmode
                        ' Reads the display's current settings. These feed the orientation check,
                        ' the choice of modeid, and the position and size stored below.
                        orig_dev_data = res.GetDisplayData(screen.name)
                        Try
                            ' A display rotated by 90 or 270 degrees is recorded as not landscape,
                            ' and 0 or 180 degrees as landscape. The check compares the
                            ' orientation field with the numeric values of those two
                            ' RotateFlipType members.
                            If orig_dev_data.dmDisplayOrientation = RotateFlipType.Rotate90FlipNone OrElse orig_dev_data.dmDisplayOrientation = RotateFlipType.Rotate270FlipNone Then
                                screen.landscape = False
                            Else
                                screen.landscape = True
                            End If
                        Catch ex As Exception
                        End Try


                        ' Picks modeid in three steps: an exact match on width, height, bit depth
                        ' and frequency; then the same without frequency; then width and height
                        ' only. FirstOrDefault takes the lowest id, which in the last step is the
                        ' highest frequency. For example, current 1920x1080 32-bit at 59 Hz with
                        ' only 60 Hz listed resolves in step two. If no step matches, modeid keeps
                        ' its previous value.
                        Dim neuMode01List As List(Of deviceMode) = screen.devicemodi.FindAll(Function(z) z.width = orig_dev_data.dmPelsWidth AndAlso z.height = orig_dev_data.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data.dmBitsPerPel AndAlso z.frequency = orig_dev_data.dmDisplayFrequency)
                        If neuMode01List?.Count > 0 Then
                            screen.modeid = neuMode01List.FirstOrDefault.id
                        Else
                            neuMode01List = screen.devicemodi.FindAll(Function(z) z.width = orig_dev_data.dmPelsWidth AndAlso z.height = orig_dev_data.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data.dmBitsPerPel)
                            If neuMode01List?.Count > 0 Then
                                screen.modeid = neuMode01List.FirstOrDefault.id
                            Else
                                neuMode01List = screen.devicemodi.FindAll(Function(z) z.width = orig_dev_data.dmPelsWidth AndAlso z.height = orig_dev_data.dmPelsHeight)
                                If neuMode01List?.Count > 0 Then
                                    screen.modeid = neuMode01List.FirstOrDefault.id
                                End If
                            End If
                        End If

                        ' Stores the display's actual position and mode values. The force path and
                        ' the orientation path later look up a mode by these exact values.
                        screen.x = orig_dev_data.dmPosition.x
                        screen.y = orig_dev_data.dmPosition.y
                        screen.width = orig_dev_data.dmPelsWidth
                        screen.height = orig_dev_data.dmPelsHeight
                        screen.frequency = orig_dev_data.dmDisplayFrequency
                        screen.bitsperpel = orig_dev_data.dmBitsPerPel
                        ' DisplayName is copied from name so both fields hold the connector name
                        ' found during this scan.
                        screen.DisplayName = screen.name

                    Next

                Else
                    ' Reconcile path: walks the displays Windows reports now and adjusts the
                    ' stored entries in place. Stored screens that are no longer reported are kept
                    ' untouched, and nothing is removed.
                    Dim screens As List(Of Resolution.DISPLAY_DEVICE) = res.GetScreensAndData()
                    For Each screen In screens
                        Dim selScreen As hwscreen = Nothing
                        ' Only displays attached to the desktop are handled. Detached connectors
                        ' are skipped entirely, so they keep whatever state they had stored
                        ' before.
                        If screen.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop) Then
                            'Screen auf dem windows ein Display anzeigt.
                            selScreen = confNew.allScreens.Find(Function(x) x.name = screen.DisplayName)
                            If selScreen Is Nothing Then
                                ' wenn kein Screen mit DeviceName mehr gefunden wurde dann nach DeviceString suchen
                                selScreen = confNew.allScreens.Find(Function(x) x.devicestring = screen.DeviceString)
                                ' The monitor now sits on this connector, so its entry takes the
                                ' connector's name, which the mode functions address.
                                If selScreen IsNot Nothing Then selScreen.name = screen.DisplayName
                            End If
                            ' From here the display has a stored entry. Which branch runs is
                            ' decided by ForceDisplaySettings, then by whether the device string
                            ' still matches, and then by orientation and position differences.
                            If selScreen IsNot Nothing Then
                                'Bildschirm stammt ursprünglich aus der Config 
                                'Für die Resolution:
                                Dim selMode1 As deviceMode
                                ' Force mode re-applies the stored width, height, bit depth and
                                ' frequency on every run. It does not refresh the device fields or
                                ' the mode list, and it does not touch modeid, which only appears
                                ' in log text here.
                                If Player.ForceDisplaySettings Then
                                    ' The mode is looked up by the stored values, not by modeid,
                                    ' so the stored values must still appear in the saved mode
                                    ' list for anything to be applied.
                                    selMode1 = selScreen.devicemodi.Find(Function(x) x.width = selScreen.width AndAlso x.height = selScreen.height AndAlso x.bitsperpel = selScreen.bitsperpel AndAlso x.frequency = selScreen.frequency)
                                    If selMode1 IsNot Nothing Then
                                        Dim validPosition As Boolean = False

                                        ' Position is passed to the change only when both the
                                        ' local and the cloud files contain this connector and
                                        ' their x or y differ. For example, local x=0 and cloud
                                        ' x=1920 sets it. Without a parsed cloud copy it stays
                                        ' False.
                                        If confRead?.allScreens?.Count > 0 Then
                                            If conf IsNot Nothing Then
                                                If conf?.allScreens?.Count > 0 Then
                                                    Dim confScreen As hwscreen = confRead.allScreens.Find(Function(x) x.name = screen.DisplayName)
                                                    Dim cloudScreen As hwscreen = conf.allScreens.Find(Function(x) x.name = screen.DisplayName)
                                                    If confScreen IsNot Nothing AndAlso cloudScreen IsNot Nothing Then
                                                        If confScreen.landscape = cloudScreen.landscape Then
                                                            Dim checker As Boolean = confScreen.normalrotate
                                                            checker = cloudScreen.normalrotate
                                                        End If

                                                        ' Because confNew is the same object as one of these
                                                        ' two configurations, one of the compared entries is
                                                        ' normally selScreen itself. Its x and y therefore
                                                        ' come from whichever copy won the version check.
                                                        If confScreen.x <> cloudScreen.x OrElse confScreen.y <> cloudScreen.y Then
                                                            validPosition = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If


                                        ' The screen's stored landscape flag and the position flag
                                        ' are passed along with the mode. NoChangeNeeded and
                                        ' Successful count as done, and Restart is only logged.
                                        ' Every other result triggers RestoreDisplaySettings, and
                                        ' the text it returns is written to the log.
                                        Dim chdisp As Resolution.DISP_CHANGE = res.ChangeDisplaySettings(selScreen, selMode1, selScreen.landscape, validPosition)
                                        If chdisp <> Resolution.DISP_CHANGE.NoChangeNeeded AndAlso chdisp <> Resolution.DISP_CHANGE.Successful Then
                                            If chdisp = Resolution.DISP_CHANGE.Restart Then
                                                WriteError($"CheckSetScreensResolution ForceDisplaySettings: Das Setzen der modeid: {selScreen.modeid.ToString} für Display: {selScreen.devicename}, DisplayID: {selScreen.name} war erfolgreich, aber ein Restart ist notwendig")
                                            Else
                                                Dim resRestore As String = res.RestoreDisplaySettings(selScreen.devicename)
                                                WriteError($"CheckSetScreensResolution ForceDisplaySettings: Das Setzen der modeid: {selScreen.modeid.ToString} für Display: {selScreen.devicename} hat den Fehler: {chdisp.ToString} zurückgegeben. Die Resolution wurde wieder zurückgesetzt auf: {resRestore}")
                                            End If
                                        End If
                                    Else
                                        ' No stored mode matches the stored values, so the display
                                        ' is left as it is.
                                        WriteError($"CheckSetScreensResolution: ForceDisplaySettings = true aber keinen DeviceModus für modeid: {selScreen.modeid.ToString} gefunden. DeviceName: {screen.DeviceName} DeviceString: {screen.DeviceString} --> nichts machen")
                                    End If

                                Else
                                    ' Force = false
                                    If selScreen.devicestring.ToLower <> screen.DeviceString.ToLower Then
                                        ' The device string differs, ignoring case, so a different
                                        ' monitor is on this connector. This can only happen when
                                        ' the entry was matched by name, because a device-string
                                        ' match means the strings are equal. The entry is rebuilt
                                        ' from the hardware, its current mode is kept, and nothing
                                        ' is applied.
                                        WriteError($"CheckSetScreensResolution: Neuer Bildschirm am Anschluss: {screen.DisplayName} gefunden. DeviceName: {screen.DeviceName} DeviceString: {screen.DeviceString} --> ForceDisplaySettings = false --> neue Modi --> bestehenden Modus belassen")

                                        selScreen.devicename = screen.DeviceName
                                        selScreen.devicestring = screen.DeviceString
                                        selScreen.deviceid = screen.DeviceID
                                        selScreen.name = screen.DisplayName
                                        ' This default is overwritten a few lines below by the
                                        ' orientation read from the current settings.
                                        selScreen.landscape = True
                                        selScreen.id = screen.DisplayName.Substring(screen.DisplayName.ToLower.IndexOf("display") + 7)
                                        ' The branch is only reached for displays attached to the
                                        ' desktop, so active always ends up True here.
                                        If screen.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop) Then
                                            selScreen.active = True
                                        Else
                                            selScreen.active = False
                                        End If

                                        ' The old monitor's modes and ids do not apply to the new
                                        ' monitor, so the list is emptied before it is
                                        ' re-enumerated and renumbered from 1.
                                        selScreen.devicemodi.Clear()

                                        Dim modiList As List(Of Devmode) = res.GetDisplayModes(selScreen.name)
                                        Dim orderedModiList As IOrderedEnumerable(Of Devmode) =
                                            modiList.OrderByDescending(Function(x) x.dmPelsWidth).ThenByDescending(Function(y) y.dmDisplayFrequency).ThenByDescending(Function(z) z.dmBitsPerPel)
                                        Dim id As Integer = 1
                                        For Each modi In orderedModiList
                                            Dim neueMode As New deviceMode
                                            neueMode.id = id
                                            neueMode.bitsperpel = modi.dmBitsPerPel
                                            neueMode.flags = modi.dmDisplayFlags
                                            neueMode.frequency = modi.dmDisplayFrequency
                                            neueMode.width = modi.dmPelsWidth
                                            neueMode.height = modi.dmPelsHeight
                                            selScreen.devicemodi.Add(neueMode)
                                            id += 1
                                        Next

                                        Dim orig_dev_data1 As Devmode
                                        orig_dev_data1 = res.GetDisplayData(selScreen.name)
                                        Try
                                            If orig_dev_data1.dmDisplayOrientation = RotateFlipType.Rotate90FlipNone OrElse orig_dev_data1.dmDisplayOrientation = RotateFlipType.Rotate270FlipNone Then
                                                selScreen.landscape = False
                                            Else
                                                selScreen.landscape = True
                                            End If
                                        Catch ex As Exception
                                        End Try


                                        ' Uses the same three-step fallback as the full scan to
                                        ' point modeid at the mode the new monitor is running now.
                                        Dim neuMode01List As List(Of deviceMode) = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data1.dmPelsWidth AndAlso z.height = orig_dev_data1.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data1.dmBitsPerPel AndAlso z.frequency = orig_dev_data1.dmDisplayFrequency)
                                        If neuMode01List?.Count > 0 Then
                                            selScreen.modeid = neuMode01List.FirstOrDefault.id
                                        Else
                                            neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data1.dmPelsWidth AndAlso z.height = orig_dev_data1.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data1.dmBitsPerPel)
                                            If neuMode01List?.Count > 0 Then
                                                selScreen.modeid = neuMode01List.FirstOrDefault.id
                                            Else
                                                neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data1.dmPelsWidth AndAlso z.height = orig_dev_data1.dmPelsHeight)
                                                If neuMode01List?.Count > 0 Then
                                                    selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                End If
                                            End If
                                        End If

                                        selScreen.x = orig_dev_data1.dmPosition.x
                                        selScreen.y = orig_dev_data1.dmPosition.y
                                        selScreen.width = orig_dev_data1.dmPelsWidth
                                        selScreen.height = orig_dev_data1.dmPelsHeight
                                        selScreen.frequency = orig_dev_data1.dmDisplayFrequency
                                        selScreen.bitsperpel = orig_dev_data1.dmBitsPerPel
                                        ' Only the current state is recorded. newmode stays
                                        ' Nothing, so the apply step at the end is skipped for
                                        ' this display.
                                        selScreen.DisplayName = screen.DisplayName

                                    Else
                                        'Der Bildschirm am Anschluss aus der Config wurde gefunden.
                                        selScreen.devicestring = screen.DeviceString
                                        ' Same monitor as stored: the device fields are refreshed
                                        ' and the stored mode list and modeid are kept for the
                                        ' checks below.
                                        selScreen.deviceid = screen.DeviceID
                                        selScreen.devicename = screen.DeviceName
                                        If screen.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop) Then
                                            selScreen.active = True
                                        Else
                                            selScreen.active = False
                                        End If


                                        ' modeChange is set when the local and cloud entries for
                                        ' this connector differ in landscape or normalrotate.
                                        ' posChange is set when they differ in x or y. Both flags
                                        ' stay False unless the two files contain the connector
                                        ' and the cloud text parsed.
                                        Dim modeChange As Boolean = False
                                        Dim posChange As Boolean = False
                                        If confRead?.allScreens?.Count > 0 Then
                                            If conf IsNot Nothing Then
                                                If conf?.allScreens?.Count > 0 Then
                                                    Dim confScreen As hwscreen = confRead.allScreens.Find(Function(x) x.name = screen.DisplayName)
                                                    Dim cloudScreen As hwscreen = conf.allScreens.Find(Function(x) x.name = screen.DisplayName)
                                                    If confScreen IsNot Nothing AndAlso cloudScreen IsNot Nothing Then
                                                        If confScreen.landscape <> cloudScreen.landscape OrElse confScreen.normalrotate <> cloudScreen.normalrotate Then
                                                            modeChange = True
                                                        End If

                                                        If confScreen.x <> cloudScreen.x OrElse confScreen.y <> cloudScreen.y Then
                                                            posChange = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Whatever mode is set here is applied once more at the
                                        ' end, with the position flag False.
                                        Dim newmode As deviceMode = Nothing

                                        If modeChange Then
                                            Dim selMode As deviceMode
                                            ' On an orientation change, the stored width, height,
                                            ' bit depth and frequency are applied together with
                                            ' the winning configuration's landscape flag and
                                            ' posChange.
                                            selMode = selScreen.devicemodi.Find(Function(x) x.width = selScreen.width AndAlso x.height = selScreen.height AndAlso x.bitsperpel = selScreen.bitsperpel AndAlso x.frequency = selScreen.frequency)
                                            If selMode IsNot Nothing Then
                                                Dim chdisp As Resolution.DISP_CHANGE = res.ChangeDisplaySettings(selScreen, selMode, selScreen.landscape, posChange)
                                                If chdisp <> Resolution.DISP_CHANGE.NoChangeNeeded AndAlso chdisp <> Resolution.DISP_CHANGE.Successful Then
                                                    If chdisp = Resolution.DISP_CHANGE.Restart Then
                                                        WriteError($"CheckSetScreensResolution: Das Setzen der ResolutionID: {selScreen.modeid.ToString} für Display: {selScreen.devicename}, DisplayID: {selScreen.name} war erfolgreich, aber ein Restart ist notwendig")
                                                    Else
                                                        Dim resRestore As String = res.RestoreDisplaySettings(selScreen.devicename)
                                                        WriteError($"CheckSetScreensResolution: Das Setzen der ResolutionID: {selScreen.modeid.ToString} für Display: {selScreen.devicename} hat den Fehler: {chdisp.ToString} zurückgegeben. Die Resolution wurde wieder zurückgesetzt auf: {resRestore}")
                                                    End If
                                                End If

                                            End If

                                            ' The modes are re-enumerated after the change
                                            ' attempt, so the ids reflect the list the display
                                            ' reports now. newmode is then located again in that
                                            ' list by value.
                                            selScreen.devicemodi.Clear()
                                            Dim modiList As List(Of Devmode) = res.GetDisplayModes(selScreen.name)
                                            Dim orderedModiList As IOrderedEnumerable(Of Devmode) =
                                                modiList.OrderByDescending(Function(x) x.dmPelsWidth).ThenByDescending(Function(y) y.dmDisplayFrequency).ThenByDescending(Function(z) z.dmBitsPerPel)
                                            Dim id As Integer = 1
                                            For Each modi In orderedModiList
                                                Dim neueMode As New deviceMode
                                                neueMode.id = id
                                                neueMode.bitsperpel = modi.dmBitsPerPel
                                                neueMode.flags = modi.dmDisplayFlags
                                                neueMode.frequency = modi.dmDisplayFrequency
                                                neueMode.width = modi.dmPelsWidth
                                                neueMode.height = modi.dmPelsHeight
                                                selScreen.devicemodi.Add(neueMode)
                                                id += 1
                                            Next

                                            If selMode IsNot Nothing Then
                                                ' Looks for selMode's values in the new list: first
                                                ' an exact match, then without frequency, then width
                                                ' and height only. When several modes share width
                                                ' and height, the highest frequency and then the
                                                ' highest bit depth wins. If the list holds none at
                                                ' all, FirstOrDefault yields Nothing and nothing is
                                                ' applied.
                                                Dim modeList As List(Of deviceMode) = selScreen.devicemodi.FindAll(Function(z) z.width = selMode.width AndAlso z.height = selMode.height AndAlso z.bitsperpel = selMode.bitsperpel AndAlso z.frequency = selMode.frequency)
                                                If modeList.Count > 0 Then
                                                    newmode = modeList.FirstOrDefault
                                                Else
                                                    modeList = selScreen.devicemodi.FindAll(Function(z) z.width = selMode.width AndAlso z.height = selMode.height AndAlso z.bitsperpel = selMode.bitsperpel)
                                                    If modeList.Count > 0 Then
                                                        newmode = modeList.FirstOrDefault
                                                    Else
                                                        modeList = selScreen.devicemodi.FindAll(Function(z) z.width = selMode.width AndAlso z.height = selMode.height)
                                                        If modeList.Count = 1 Then
                                                            newmode = modeList.FirstOrDefault
                                                        Else
                                                            newmode = modeList.OrderByDescending(Function(x) x.frequency).ThenByDescending(Function(y) y.bitsperpel).FirstOrDefault
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' The stored values match no mode, so no change was
                                                ' attempted. The entry is aligned with the display's
                                                ' current settings instead.
                                                WriteError($"CheckSetScreensResolution: Orientation change bisheriger Modus: {selScreen.modeid} nicht in der Liste von Display: {screen.DisplayName} gefunden. DeviceName: {screen.DeviceName} DeviceString: {screen.DeviceString} --> neue Modi --> aktuellen Modus nehmen")

                                                Dim orig_dev_data5 As Devmode
                                                orig_dev_data5 = res.GetDisplayData(selScreen.name)
                                                Try
                                                    If orig_dev_data5.dmDisplayOrientation = RotateFlipType.Rotate90FlipNone OrElse orig_dev_data5.dmDisplayOrientation = RotateFlipType.Rotate270FlipNone Then
                                                        selScreen.landscape = False
                                                    Else
                                                        selScreen.landscape = True
                                                    End If
                                                Catch ex As Exception
                                                End Try

                                                Dim neuMode01List As List(Of deviceMode) = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data5.dmPelsWidth AndAlso z.height = orig_dev_data5.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data5.dmBitsPerPel AndAlso z.frequency = orig_dev_data5.dmDisplayFrequency)
                                                If neuMode01List?.Count > 0 Then
                                                    selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                Else
                                                    neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data5.dmPelsWidth AndAlso z.height = orig_dev_data5.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data5.dmBitsPerPel)
                                                    If neuMode01List?.Count > 0 Then
                                                        selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                    Else
                                                        neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data5.dmPelsWidth AndAlso z.height = orig_dev_data5.dmPelsHeight)
                                                        If neuMode01List?.Count > 0 Then
                                                            selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                        End If
                                                    End If
                                                End If

                                                selScreen.x = orig_dev_data5.dmPosition.x
                                                selScreen.y = orig_dev_data5.dmPosition.y
                                                selScreen.width = orig_dev_data5.dmPelsWidth
                                                selScreen.height = orig_dev_data5.dmPelsHeight
                                                selScreen.frequency = orig_dev_data5.dmDisplayFrequency
                                                selScreen.bitsperpel = orig_dev_data5.dmBitsPerPel
                                                selScreen.DisplayName = screen.DisplayName
                                            End If

                                        Else
                                            ' A screen that was detached during a full rescan was
                                            ' stored without modes. Its list is built here, and
                                            ' modeid is left as it is.
                                            If selScreen.devicemodi.Count = 0 Then
                                                WriteError($"CheckSetScreensResolution: devicemodi waren leer. --> neue Liste aufbauen")
                                                Dim modiList As List(Of Devmode) = res.GetDisplayModes(selScreen.name)
                                                Dim orderedModiList As IOrderedEnumerable(Of Devmode) =
                                                modiList.OrderByDescending(Function(x) x.dmPelsWidth).ThenByDescending(Function(y) y.dmDisplayFrequency).ThenByDescending(Function(z) z.dmBitsPerPel)
                                                Dim id As Integer = 1
                                                For Each modi In orderedModiList
                                                    Dim neueMode As New deviceMode
                                                    neueMode.id = id
                                                    neueMode.bitsperpel = modi.dmBitsPerPel
                                                    neueMode.flags = modi.dmDisplayFlags
                                                    neueMode.frequency = modi.dmDisplayFrequency
                                                    neueMode.width = modi.dmPelsWidth
                                                    neueMode.height = modi.dmPelsHeight
                                                    selScreen.devicemodi.Add(neueMode)
                                                    id += 1
                                                Next
                                            End If

                                            ' Without an orientation change, the stored modeid
                                            ' decides the mode. getDMbySpecs then asks for a mode
                                            ' with those specs, and a returned width that differs
                                            ' from the requested width is treated as invalid.
                                            newmode = selScreen.devicemodi.Find(Function(x) x.id = selScreen.modeid)
                                            If newmode IsNot Nothing Then
                                                Dim check As Devmode = res.getDMbySpecs(res.Str2ByteA(selScreen.name), newmode.height, newmode.width, newmode.frequency, newmode.flags, newmode.bitsperpel)
                                                If check.dmPelsWidth <> newmode.width Then
                                                    ' The stored mode is not valid for the display. The
                                                    ' list is rebuilt, modeid and the stored geometry
                                                    ' are taken from the current settings, and nothing
                                                    ' is applied.
                                                    WriteError($"CheckSetScreensResolution: gewünschter Modus: {selScreen.modeid} von Display: {Screen.DisplayName} ist kein gültiger Modus. DeviceName: {screen.DeviceName} DeviceString: {screen.DeviceString} --> neue Modi --> bestehenden Modus belassen")
                                                    selScreen.devicemodi.Clear()

                                                    Dim modiList2 As List(Of Devmode) = res.GetDisplayModes(screen.DeviceName)
                                                    Dim orderedModiList2 As IOrderedEnumerable(Of Devmode) = modiList2.OrderByDescending(Function(x) x.dmPelsWidth).ThenByDescending(Function(y) y.dmDisplayFrequency).ThenByDescending(Function(z) z.dmBitsPerPel)
                                                    Dim id2 As Integer = 1
                                                    For Each modi In orderedModiList2
                                                        Dim neueMode As New deviceMode
                                                        neueMode.id = id2
                                                        neueMode.bitsperpel = modi.dmBitsPerPel
                                                        neueMode.flags = modi.dmDisplayFlags
                                                        neueMode.frequency = modi.dmDisplayFrequency
                                                        neueMode.width = modi.dmPelsWidth
                                                        neueMode.height = modi.dmPelsHeight
                                                        selScreen.devicemodi.Add(neueMode)
                                                        id2 += 1
                                                    Next

                                                    Dim orig_dev_data3 As Devmode
                                                    orig_dev_data3 = res.GetDisplayData(selScreen.name)
                                                    Try
                                                        If orig_dev_data3.dmDisplayOrientation = RotateFlipType.Rotate90FlipNone OrElse orig_dev_data3.dmDisplayOrientation = RotateFlipType.Rotate270FlipNone Then
                                                            selScreen.landscape = False
                                                        Else
                                                            selScreen.landscape = True
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                    Dim neuMode01List As List(Of deviceMode) = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data3.dmPelsWidth AndAlso z.height = orig_dev_data3.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data3.dmBitsPerPel AndAlso z.frequency = orig_dev_data3.dmDisplayFrequency)
                                                    If neuMode01List?.Count > 0 Then
                                                        selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                    Else
                                                        neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data3.dmPelsWidth AndAlso z.height = orig_dev_data3.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data3.dmBitsPerPel)
                                                        If neuMode01List?.Count > 0 Then
                                                            selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                        Else
                                                            neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data3.dmPelsWidth AndAlso z.height = orig_dev_data3.dmPelsHeight)
                                                            If neuMode01List?.Count > 0 Then
                                                                selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                            End If
                                                        End If
                                                    End If

                                                    selScreen.x = orig_dev_data3.dmPosition.x
                                                    selScreen.y = orig_dev_data3.dmPosition.y
                                                    selScreen.width = orig_dev_data3.dmPelsWidth
                                                    selScreen.height = orig_dev_data3.dmPelsHeight
                                                    ' Clearing newmode skips the apply step at the end,
                                                    ' so the display keeps its current mode.
                                                    newmode = Nothing

                                                Else
                                                    'Der in der config aufgeführte Modus ist ein gültiger Modus und kann gesetzt werden.

                                                    If posChange Then
                                                        ' When the two configurations place this connector
                                                        ' differently, the stored mode is applied once here
                                                        ' with the position flag set. The same mode is then
                                                        ' applied again at the end without position.
                                                        Dim selModePos As deviceMode
                                                        selModePos = selScreen.devicemodi.Find(Function(x) x.id = selScreen.modeid)
                                                        If selModePos IsNot Nothing Then

                                                            Dim chdisp1 As Resolution.DISP_CHANGE = res.ChangeDisplaySettings(selScreen, selModePos, selScreen.landscape, posChange)
                                                            If chdisp1 <> Resolution.DISP_CHANGE.NoChangeNeeded AndAlso chdisp1 <> Resolution.DISP_CHANGE.Successful Then
                                                                If chdisp1 = Resolution.DISP_CHANGE.Restart Then
                                                                    WriteError($"CheckSetScreensResolution: Das Setzen der ResolutionID: {selScreen.modeid.ToString} für Display: {selScreen.devicename}, DisplayID: {selScreen.name} war erfolgreich, aber ein Restart ist notwendig")
                                                                Else
                                                                    Dim resRestore As String = res.RestoreDisplaySettings(selScreen.devicename)
                                                                    WriteError($"CheckSetScreensResolution: Das Setzen der ResolutionID: {selScreen.modeid.ToString} für Display: {selScreen.devicename} hat den Fehler: {chdisp1.ToString} zurückgegeben. Die Resolution wurde wieder zurückgesetzt auf: {resRestore}")
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                End If
                                            Else
                                                ' modeid is not in the stored list. The list is
                                                ' rebuilt and modeid points at the current mode.
                                                ' newmode is Nothing, so nothing is applied.
                                                WriteError($"CheckSetScreensResolution: gewünschter Modus: {selScreen.modeid} nicht in der Liste von Display: {Screen.DisplayName} gefunden. DeviceName: {screen.DeviceName} DeviceString: {screen.DeviceString} --> neue Modi --> aktuellen Modus behalten")
                                                'neue Modi
                                                selScreen.devicemodi.Clear()
                                                Dim modiList3 As List(Of Devmode) = res.GetDisplayModes(screen.DisplayName)
                                                Dim orderedModiList3 As IOrderedEnumerable(Of Devmode) = modiList3.OrderByDescending(Function(x) x.dmPelsWidth).ThenByDescending(Function(y) y.dmDisplayFrequency).ThenByDescending(Function(z) z.dmBitsPerPel)
                                                Dim id3 As Integer = 1
                                                For Each modi In orderedModiList3
                                                    Dim neueMode As New deviceMode
                                                    neueMode.id = id3
                                                    neueMode.bitsperpel = modi.dmBitsPerPel
                                                    neueMode.flags = modi.dmDisplayFlags
                                                    neueMode.frequency = modi.dmDisplayFrequency
                                                    neueMode.width = modi.dmPelsWidth
                                                    neueMode.height = modi.dmPelsHeight
                                                    selScreen.devicemodi.Add(neueMode)
                                                    id3 += 1
                                                Next

                                                Dim orig_dev_data4 As Devmode
                                                orig_dev_data4 = res.GetDisplayData(selScreen.name)
                                                Try
                                                    If orig_dev_data4.dmDisplayOrientation = RotateFlipType.Rotate90FlipNone OrElse orig_dev_data4.dmDisplayOrientation = RotateFlipType.Rotate270FlipNone Then
                                                        selScreen.landscape = False
                                                    Else
                                                        selScreen.landscape = True
                                                    End If
                                                Catch ex As Exception
                                                End Try

                                                Dim neuMode01List As List(Of deviceMode) = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data4.dmPelsWidth AndAlso z.height = orig_dev_data4.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data4.dmBitsPerPel AndAlso z.frequency = orig_dev_data4.dmDisplayFrequency)
                                                If neuMode01List?.Count > 0 Then
                                                    selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                Else
                                                    neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data4.dmPelsWidth AndAlso z.height = orig_dev_data4.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data4.dmBitsPerPel)
                                                    If neuMode01List?.Count > 0 Then
                                                        selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                    Else
                                                        neuMode01List = selScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data4.dmPelsWidth AndAlso z.height = orig_dev_data4.dmPelsHeight)
                                                        If neuMode01List?.Count > 0 Then
                                                            selScreen.modeid = neuMode01List.FirstOrDefault.id
                                                        End If
                                                    End If
                                                End If

                                                selScreen.x = orig_dev_data4.dmPosition.x
                                                selScreen.y = orig_dev_data4.dmPosition.y
                                                selScreen.width = orig_dev_data4.dmPelsWidth
                                                selScreen.height = orig_dev_data4.dmPelsHeight

                                            End If
                                        End If
                                        ' Applies the chosen mode without position. modeid moves
                                        ' to newmode's id on success, NoChangeNeeded or Restart.
                                        ' On any other result, the settings are restored and
                                        ' modeid stays unchanged.
                                        If newmode IsNot Nothing Then
                                            Dim chdisp As Resolution.DISP_CHANGE = res.ChangeDisplaySettings(selScreen, newmode, selScreen.landscape, False)
                                            If chdisp <> Resolution.DISP_CHANGE.NoChangeNeeded AndAlso chdisp <> Resolution.DISP_CHANGE.Successful Then
                                                If chdisp = Resolution.DISP_CHANGE.Restart Then
                                                    selScreen.modeid = newmode.id
                                                    WriteError($"CheckSetScreensResolution: Das Setzen der ResolutionID: {selScreen.modeid.ToString} für Display: {selScreen.devicename}, DisplayID: {selScreen.name} war erfolgreich, aber ein Restart ist notwendig")
                                                Else
                                                    Dim resRestore As String = res.RestoreDisplaySettings(selScreen.devicename)
                                                    WriteError($"CheckSetScreensResolution: Das Setzen der ResolutionID: {selScreen.modeid.ToString} für Display: {selScreen.devicename} hat den Fehler: {chdisp.ToString} zurückgegeben. Die Resolution wurde wieder zurückgesetzt auf: {resRestore}")
                                                End If
                                            Else
                                                selScreen.modeid = newmode.id
                                            End If
                                        End If
                                    End If

                                End If
                            Else
                                ' The attached display has no stored entry, so a new one is
                                ' appended with its modes, current mode id, position and size. No
                                ' display settings are changed for it.
                                Dim neuScreen As New hwscreen
                                neuScreen.devicename = screen.DeviceName
                                neuScreen.devicestring = screen.DeviceString
                                neuScreen.deviceid = screen.DeviceID
                                neuScreen.name = screen.DisplayName
                                neuScreen.id = screen.DisplayName.Substring(screen.DisplayName.ToLower.IndexOf("display") + 7)
                                If screen.StateFlags.HasFlag(Resolution.DisplayDeviceStateFlags.AttachedToDesktop) Then
                                    neuScreen.active = True
                                Else
                                    neuScreen.active = False
                                End If


                                ' Same ordering and numbering from 1 as every other mode list, so
                                ' the modeid chosen below is consistent with later runs.
                                Dim modiList As List(Of Devmode) = res.GetDisplayModes(neuScreen.name)
                                Dim orderedModiList As IOrderedEnumerable(Of Devmode) =
                                    modiList.OrderByDescending(Function(x) x.dmPelsWidth).ThenByDescending(Function(y) y.dmDisplayFrequency).ThenByDescending(Function(z) z.dmBitsPerPel)
                                Dim id As Integer = 1
                                For Each modi In orderedModiList
                                    Dim neueMode As New deviceMode
                                    neueMode.id = id
                                    neueMode.bitsperpel = modi.dmBitsPerPel
                                    neueMode.flags = modi.dmDisplayFlags
                                    neueMode.frequency = modi.dmDisplayFrequency
                                    neueMode.width = modi.dmPelsWidth
                                    neueMode.height = modi.dmPelsHeight
                                    neuScreen.devicemodi.Add(neueMode)
                                    id += 1
                                Next
                                Dim orig_dev_data0 As Devmode
                                orig_dev_data0 = res.GetDisplayData(neuScreen.name)
                                Try
                                    If orig_dev_data0.dmDisplayOrientation = RotateFlipType.Rotate90FlipNone OrElse orig_dev_data0.dmDisplayOrientation = RotateFlipType.Rotate270FlipNone Then
                                        neuScreen.landscape = False
                                    Else
                                        neuScreen.landscape = True
                                    End If
                                Catch ex As Exception
                                End Try

                                Dim neuMode01List As List(Of deviceMode) = neuScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data0.dmPelsWidth AndAlso z.height = orig_dev_data0.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data0.dmBitsPerPel AndAlso z.frequency = orig_dev_data0.dmDisplayFrequency)
                                If neuMode01List?.Count > 0 Then
                                    neuScreen.modeid = neuMode01List.FirstOrDefault.id
                                Else
                                    neuMode01List = neuScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data0.dmPelsWidth AndAlso z.height = orig_dev_data0.dmPelsHeight AndAlso z.bitsperpel = orig_dev_data0.dmBitsPerPel)
                                    If neuMode01List?.Count > 0 Then
                                        neuScreen.modeid = neuMode01List.FirstOrDefault.id
                                    Else
                                        neuMode01List = neuScreen.devicemodi.FindAll(Function(z) z.width = orig_dev_data0.dmPelsWidth AndAlso z.height = orig_dev_data0.dmPelsHeight)
                                        If neuMode01List?.Count > 0 Then
                                            neuScreen.modeid = neuMode01List.FirstOrDefault.id
                                        End If
                                    End If
                                End If

                                neuScreen.x = orig_dev_data0.dmPosition.x
                                neuScreen.y = orig_dev_data0.dmPosition.y
                                neuScreen.width = orig_dev_data0.dmPelsWidth
                                neuScreen.height = orig_dev_data0.dmPelsHeight
                                confNew.allScreens.Add(neuScreen)
                            End If
                        End If

                    Next
                End If

                ' Null members are written out explicitly and the JSON is indented. The serialized
                ' text is stored back into cloudConfig and becomes the new file content.
                Dim settings As New JsonSerializerSettings With {
                    .NullValueHandling = NullValueHandling.Include,
                    .Formatting = Formatting.Indented
                }

                ' Serialisierung des Objekts in einen JSON-String
                cloudConfig = JsonConvert.SerializeObject(confNew, settings)

                ' Before writing, the current file is copied to a timestamped backup, overwriting
                ' an existing backup with the same second-resolution name. It is then moved to
                ' .save. After a successful run, .save and the timestamped copy both hold the
                ' previous content.
                Dim Backupdatei As String = $"{ScreensFile}_{Date.Now.ToString("yyyy-MM-dd-HH-mm-ss")}"
                If File.Exists(ScreensFile) Then
                    File.Copy(ScreensFile, Backupdatei, True)
                End If
                ' The old .save is deleted first because File.Move throws when the destination
                ' file already exists.
                If File.Exists(ScreensFile & ".save") Then
                    File.Delete(ScreensFile & ".save")
                End If
                If File.Exists(ScreensFile) Then
                    File.Move(ScreensFile, ScreensFile & ".save")
                End If
                ' If this write fails, the previous content is still in .save and the timestamped
                ' backup, and the catch below logs the error.
                File.WriteAllText(Me.ScreensFile, cloudConfig)
            Catch ex As Exception
                ' Only a non-empty message is logged. When there is an inner exception, the
                ' deepest of at most two inner levels supplies the extra text.
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError($"{VplayerF.GetCaller("CheckSetScreensResolution")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                    Else
                        WriteError($"{VplayerF.GetCaller("CheckSetScreensResolution")}: Fehlermeldung: {ex.Message}")
                    End If
                End If
            End Try
        End Using
    End Function

End Class
