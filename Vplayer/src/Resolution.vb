Imports System.Runtime.InteropServices
Imports pellaVik

Public Class Resolution

    ''' <summary>
    ''' Taken once when the instance is created; used here only for error logging.
    ''' </summary>
    Dim MyVplayer As VplayerF = VplayerF.Current

    'Grundlage hierfür: http://technet.microsoft.com/library/cc766430(WS.10).aspx
    'Anmerkung: es gibt viele ähnliche Lösungen ( this is one but not very exact: http://www.codeproject.com/Tips/635753/Set-Resolution-and-Other-Screen-Properties-Progra)

    'WINDOWS API CALLS'
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function EnumDisplayDevices(lpDevice As String, iDevNum As UInteger,
        ByRef lpDisplayDevice As DISPLAY_DEVICE, dwFlags As UInteger) _
    As <MarshalAs(UnmanagedType.U4)> Integer

        ' returns 0 if the call failed, non-zero otherwise
    End Function
    ''' <summary>
    ''' No CharSet is given, so the ANSI entry point is used and the device name is passed as
    ''' raw bytes from Str2ByteA.
    ''' </summary>
    <DllImport("User32.dll")>
    Private Shared Function EnumDisplaySettings(ByVal lpszDeviceName() As Byte, <MarshalAs(UnmanagedType.U4)> ByVal iModeNum As Integer, ByRef lpDevMode As Devmode) As Boolean
        'returns true if it can get a setting for a specified display device
        ' call with the value in iModeNum set to 0 to get the first setting for the display device
        ' each subsequent call requires the value of iModeNum to be incremented by 1 until the function returns false which means the last setting has been retrieved
    End Function
    ''' <summary>
    ''' ANSI entry point as well; the device name comes from Str2ByteA.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function ChangeDisplaySettingsEx(ByVal lpszDeviceName() As Byte, ByRef lpDevMode As Devmode, ByVal hwnd As IntPtr, ByVal dwflags As UInteger, ByVal lParam As IntPtr) As DISP_CHANGE
        'returns one of the DISP_CHANGE enumerations depending on success or type of failure
    End Function

    ''' <summary>
    ''' CharSet.Auto gives Unicode strings here, matching the Unicode EnumDisplayDevices
    ''' declaration.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure DISPLAY_DEVICE
        <MarshalAs(UnmanagedType.U4)>
        Public cb As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public DeviceName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Public DeviceString As String
        <MarshalAs(UnmanagedType.U4)>
        Public StateFlags As DisplayDeviceStateFlags
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Public DeviceID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Public DeviceKey As String
        ''' <summary>
        ''' Filled by GetScreensAndData with the adapter name, not by the API.
        ''' </summary>
        Public DisplayName As String
    End Structure
    <Flags()>
    Public Enum DisplayDeviceStateFlags As Integer
        ''' <summary>The device is part of the desktop.</summary>
        AttachedToDesktop = &H1
        MultiDriver = &H2
        ''' <summary>The primary desktop is on this device.</summary>
        PrimaryDevice = &H4
        ''' <summary>Represents a pseudo device used to mirror application drawing for remoting or other purposes.</summary>
        MirroringDriver = &H8
        ''' <summary>The device is VGA compatible.</summary>
        VGACompatible = &H10
        ''' <summary>The device is removable; it cannot be the primary display.</summary>
        Removable = &H20
        ''' <summary>The device has more display modes than its output devices support.</summary>
        ModesPruned = &H8000000
        Remote = &H4000000
        Disconnect = &H2000000
    End Enum
    ''' <summary>
    ''' Values equal the Win32 DISP_CHANGE_* result codes returned by ChangeDisplaySettingsEx.
    ''' </summary>
    Public Enum DISP_CHANGE As Integer
        Successful = 0
        Restart = 1
        Failed = -1
        BadMode = -2
        NotUpdated = -3
        BadFlags = -4
        BadParam = -5
        BadDualView = -6
        NoChangeNeeded = -7
    End Enum
    <Flags()>
    Public Enum ChangeDisplaySettingsFlags As UInteger
        CDS_NONE = &H0
        CDS_UPDATEREGISTRY = &H1
        CDS_TEST = &H2
        CDS_FULLSCREEN = &H4
        CDS_GLOBAL = &H8
        CDS_SET_PRIMARY = &H10
        CDS_VIDEOPARAMETERS = &H20
        CDS_ENABLE_UNSAFE_MODES = &H100
        CDS_DISABLE_UNSAFE_MODES = &H200
        CDS_RESET = &H40000000
        CDS_RESET_EX = &H20000000
        CDS_NORESET = &H10000000
    End Enum
    ''' <summary>
    ''' Values equal the Win32 DM_* bits that mark which DEVMODE members are valid.
    ''' </summary>
    Public Enum DEVMODE_Flags As UInteger
        'Specifies that the dmBitsPerPel member contains valid data.
        DM_BITSPERPEL = &H40000
        'Specifies that the dmDisplayFlags member contains valid data.
        DM_DISPLAYFLAGS = &H200000
        'Specifies that the dmDisplayFrequency member contains valid data.
        DM_DISPLAYFREQUENCY = &H400000
        'Specifies that the dmPelsHeight member contains valid data
        DM_PELSHEIGHT = &H100000
        'Specifies that the dmPelsWidth member contains valid data
        DM_PELSWIDTH = &H80000
        'Specifies that the dmPosition member contains valid data
        DM_POSITION = &H20
    End Enum

    'Adapted from: http://pinvoke.net/default.aspx/user32/changedisplaysettings.html
    'Added comments and structure for DISP_CHANGE and DEVMODE_Flags; added ENUM list to passed dwFlags param of ChangeDisplaySettingsEx; made several changes to variable and parameter names and types
    'Now includes safe guard to only change the screen resolution if the current resolution differs from the resolution selected
    'Now includes support for passing current screen selected in display mode mgr to the ChangeDisplaySettingsEx call
    'Now primary screen (or any other screen) can be moved ON the Virtual Desktop (negative positions seem to produce unpredictable results)
    'Added emnumerated value for DISP_CHANGE.Failed 
    ' Modified to include Additional requirements as expanded above

    Public Function ChangeDisplaySettings(ByRef theHWScreen As hwscreen, ByVal mode As deviceMode, ByVal landscape As Boolean, Optional xyHasChanged As Boolean = False) As DISP_CHANGE
        Dim functionReturnValue As DISP_CHANGE = DISP_CHANGE.Successful

        Try
            Dim changeResolution As Boolean = False
            Dim rotated As Boolean = False
            Dim changeOrientation As Boolean = False
            Dim newOrientation As UInteger = 0

            'setup the devmode structure
            _oldDevmode = New Devmode()
            ' dmSize must hold the structure size before EnumDisplaySettings will fill the
            ' structure.
            _oldDevmode.dmSize = CType(Marshal.SizeOf(_oldDevmode), UShort)
            Dim DisplNameA() As Byte = Str2ByteA(theHWScreen.name)

            'get the display information using the default display screen
            EnumDisplaySettings(DisplNameA, EnumCurrentSettings, _oldDevmode)

            If _oldDevmode.dmPelsWidth <> mode.width Then changeResolution = True        'is the resolution different?
            If _oldDevmode.dmPelsHeight <> mode.height Then changeResolution = True     'is the resolution different?
            If _oldDevmode.dmDisplayFrequency <> mode.frequency Then changeResolution = True     'is the resolution different?
            If _oldDevmode.dmBitsPerPel <> mode.bitsperpel Then changeResolution = True     'is the resolution different?
            If _oldDevmode.dmDisplayFlags <> mode.flags Then changeResolution = True
            ' A move alone, with an unchanged mode, still needs a call so that the new
            ' position is sent.
            If xyHasChanged Then changeResolution = True                'same Point but moved so changed anyway

            If landscape = False Then
                ' RotateFlipType values 0 to 3 equal the Win32 orientations 0, 90, 180 and 270
                ' degrees, so they can be compared with dmDisplayOrientation. "rotated" means
                ' the screen is already portrait but turned the wrong way for normalrotate.
                ' "changeOrientation" means it is still landscape.
                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.Rotate90FlipNone And theHWScreen.normalrotate = False Then rotated = True
                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.Rotate270FlipNone And theHWScreen.normalrotate Then rotated = True

                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.RotateNoneFlipNone Then changeOrientation = True
                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.Rotate180FlipNone Then changeOrientation = True

                If changeOrientation = True Or rotated = True Then
                    If theHWScreen.normalrotate Then
                        newOrientation = System.Drawing.RotateFlipType.Rotate90FlipNone
                    Else
                        newOrientation = System.Drawing.RotateFlipType.Rotate270FlipNone
                    End If
                End If
            Else
                ' Mirror of the portrait branch: the landscape target is 0 degrees when
                ' normalrotate is set and 180 degrees when it is not.
                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.RotateNoneFlipNone And theHWScreen.normalrotate = False Then rotated = True
                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.Rotate180FlipNone And theHWScreen.normalrotate Then rotated = True

                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.Rotate270FlipNone Then changeOrientation = True
                If _oldDevmode.dmDisplayOrientation = System.Drawing.RotateFlipType.Rotate90FlipNone Then changeOrientation = True

                If changeOrientation = True Or rotated = True Then
                    If theHWScreen.normalrotate Then
                        newOrientation = System.Drawing.RotateFlipType.RotateNoneFlipNone
                    Else
                        newOrientation = System.Drawing.RotateFlipType.Rotate180FlipNone
                    End If
                End If
            End If

            If changeResolution Or changeOrientation Or rotated Then
                Dim newSettings As Devmode = getDMbySpecs(DisplNameA, mode.height, mode.width, mode.frequency, mode.flags, mode.bitsperpel)
                ' Moving between landscape and portrait swaps width and height. For example,
                ' 1920x1080 becomes 1080x1920 when turned to 90 or 270 degrees.
                If changeOrientation Then
                    newSettings.dmDisplayOrientation = newOrientation
                    Dim temp As UInteger = newSettings.dmPelsWidth
                    newSettings.dmPelsWidth = newSettings.dmPelsHeight
                    newSettings.dmPelsHeight = temp
                End If
                ' A turn within the same family (90 to 270, or 0 to 180) keeps the width and
                ' height, so only the orientation is replaced.
                If rotated Then newSettings.dmDisplayOrientation = newOrientation
                If xyHasChanged Then
                    newSettings.dmPosition.x = theHWScreen.x
                    newSettings.dmPosition.y = theHWScreen.y
                    newSettings.dmFields = newSettings.dmFields Or DEVMODE_Flags.DM_POSITION
                End If

                ' A zero width means getDMbySpecs found no mode matching the request, so no
                ' change call is made and BadMode is returned.
                If newSettings.dmPelsWidth > 0 Then
                    ' CDS_UPDATEREGISTRY applies the mode now and also stores it in the
                    ' registry, so it persists.
                    functionReturnValue = ChangeDisplaySettingsEx(DisplNameA, newSettings, IntPtr.Zero, ChangeDisplaySettingsFlags.CDS_UPDATEREGISTRY, IntPtr.Zero)
                Else
                    functionReturnValue = DISP_CHANGE.BadMode
                End If
            Else       'prevent unneeded resolution changes
                ' The API is not called when width, height, frequency, depth, flags,
                ' orientation and position all match.
                functionReturnValue = DISP_CHANGE.NoChangeNeeded
            End If

            'query and update the HWScreen properties
            Dim aHWScreen As New Devmode()
            aHWScreen.dmSize = CType(Marshal.SizeOf(aHWScreen), UShort)
            EnumDisplaySettings(DisplNameA, EnumCurrentSettings, aHWScreen)
            theHWScreen.x = aHWScreen.dmPosition.x
            theHWScreen.y = aHWScreen.dmPosition.y
            theHWScreen.width = aHWScreen.dmPelsWidth
            theHWScreen.height = aHWScreen.dmPelsHeight

        Catch ex As Exception
            ' Exceptions are logged and not rethrown; the caller gets whatever return value
            ' was set before the failure.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("ChangeDisplaySettings")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("ChangeDisplaySettings")))
                End If
            End If
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Passing -1 as the mode index makes EnumDisplaySettings return the mode in use now, not
    ''' an entry from the mode list.
    ''' </summary>
    Const EnumCurrentSettings As Integer = -1
    ''' <summary>
    ''' Private static state: one saved mode shared by every instance and every screen. Each
    ''' ChangeDisplaySettings call overwrites it, so RestoreDisplaySettings returns to the mode
    ''' read by the most recent call, whichever screen that was.
    ''' </summary>
    Private Shared _oldDevmode As Devmode
    Public Function RestoreDisplaySettings(displayname As String) As String
        Dim temp As String = ""
        Try
            Dim result As DISP_CHANGE = ChangeDisplaySettingsEx(Str2ByteA(displayname), _oldDevmode, IntPtr.Zero, ChangeDisplaySettingsFlags.CDS_UPDATEREGISTRY, IntPtr.Zero)
            ' NoChangeNeeded counts as success. The result looks like "1920x1080x60"; on
            ' failure or exception it is an empty string.
            If result = DISP_CHANGE.NoChangeNeeded OrElse result = DISP_CHANGE.Successful Then
                temp = String.Format("{0}x{1}x{2}", _oldDevmode.dmPelsWidth.ToString, _oldDevmode.dmPelsHeight.ToString, _oldDevmode.dmDisplayFrequency.ToString)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("RestoreDisplaySettings")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("RestoreDisplaySettings")))
                End If
            End If
        End Try
        Return temp  ' Lieber "" als Nothing am String-Rückgabewert
    End Function

    'ADDED
    ' this function returns a Devmode structure that contains a specific video mode based on the criteria passed to it
    Public Function getDMbySpecs(DisplNameA() As Byte, H As Integer, W As Integer, F As Integer, G As Integer, B As Integer) As Devmode
        ' Stays the default (all-zero) Devmode when no mode matches or when an exception is
        ' logged. Callers check dmPelsWidth > 0.
        Dim functionReturnValue As Devmode = Nothing

        Try
            Dim video_mode As New Devmode()
            video_mode.dmSize = CType(Marshal.SizeOf(video_mode), Short)

            ' Mode indexes start at 0 and go up until the call returns False. -1 in any
            ' criterion means "any". For example, H=1080, W=1920, F=-1, G=-1, B=32 returns the
            ' first 32-bit 1920x1080 mode at any frequency.
            For Mode As Integer = 0 To Integer.MaxValue
                Dim ret As Boolean = EnumDisplaySettings(DisplNameA, Mode, video_mode)
                ' if EnumDisplaySettings returns false then either there was a problem OR we have already check all of the screen modes
                ' a return value of 0 means that there are no more modes to check
                If ret = False Then
                    ' no more modes to check so break out of currentMode While loop
                    Exit For
                End If

                ' if all of the arguments passed in are a match for this mode then we found what we are looking for
                If (B = -1 OrElse B = video_mode.dmBitsPerPel) AndAlso (H = -1 OrElse H = video_mode.dmPelsHeight) AndAlso (W = -1 OrElse W = video_mode.dmPelsWidth) AndAlso (G = -1 OrElse G = video_mode.dmDisplayFlags) AndAlso (F = -1 OrElse F = video_mode.dmDisplayFrequency) Then
                    ' The first match in enumeration order wins, even if later modes also
                    ' match.
                    functionReturnValue = video_mode
                    Exit For
                End If
            Next
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("getDMbySpecs")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("getDMbySpecs")))
                End If
            End If
        End Try
        Return functionReturnValue
    End Function

    Public Function Str2ByteA(str As String) As Byte()
        ' converts a string into a byte array; if the str var cannot be converted then this function returns nothing
        Dim by() As Byte = Nothing

        Try
            ' The native functions read the name up to a terminating zero, which is added
            ' here. A Nothing string throws; the error is logged and Nothing is returned.
            by = System.Text.Encoding.UTF8.GetBytes(str.PadRight(str.Length + 1, ChrW(0)))
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("Str2ByteA")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("Str2ByteA")))
                End If
            End If
        End Try
        Return by
    End Function

    Private Function Str2CharA(str As String) As Char()
        ' converts a string into a character array; if the str var cannot be converted then this function returns nothing
        Dim chars() As Char = Nothing

        Try
            ' A Nothing string throws here; the error is logged and Nothing is returned.
            chars = str.ToCharArray()
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("Str2CharA")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("Str2CharA")))
                End If
            End If
        End Try
        Return chars
    End Function

    Public Function GetDisplayModes(displayname As String) As List(Of Devmode)
        GetDisplayModes = New List(Of Devmode)
        Try
            Dim Their_Device As New Devmode()
            Their_Device.dmSize = CType(Marshal.SizeOf(Their_Device), UShort)

            Dim Mode As Integer = 0
            Dim DisplNameA() As Byte = Str2ByteA(displayname)
            While EnumDisplaySettings(DisplNameA, Mode, Their_Device)
                ' Find's result having zero width is taken to mean this mode is not in the
                ' list yet. Modes equal in width, height, flags, frequency and depth collapse
                ' to the first one enumerated, so the list keeps driver order without
                ' duplicates.
                If GetDisplayModes.Find(Function(x) x.dmPelsWidth = Their_Device.dmPelsWidth AndAlso x.dmPelsHeight = Their_Device.dmPelsHeight AndAlso x.dmDisplayFlags = Their_Device.dmDisplayFlags AndAlso x.dmDisplayFrequency = Their_Device.dmDisplayFrequency AndAlso x.dmBitsPerPel = Their_Device.dmBitsPerPel).dmPelsWidth = 0 Then
                    GetDisplayModes.Add(Their_Device)
                End If
                Mode += 1
            End While
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("GetDisplayModes")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("GetDisplayModes")))
                End If
            End If
        End Try
        Return GetDisplayModes
    End Function

    Public Function GetDisplayData(displayname As String) As Devmode
        Dim video_mode As Devmode = New Devmode()
        Try
            Dim current_mode As New Devmode()
            current_mode.dmSize = CType(Marshal.SizeOf(current_mode), UShort)

            ' The result of the call is ignored. If it fails, the returned mode has zero
            ' fields apart from dmSize.
            EnumDisplaySettings(Str2ByteA(displayname), EnumCurrentSettings, current_mode)

            video_mode = current_mode
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("GetDisplayData")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("GetDisplayData")))
                End If
            End If
        End Try
        Return video_mode
    End Function

    Public Function GetScreensAndData() As List(Of DISPLAY_DEVICE)

        Dim ScreensAndData As List(Of DISPLAY_DEVICE) = New List(Of DISPLAY_DEVICE)
        Try
            Dim iDevNum As Integer
            Dim tDisplayDevice As New DISPLAY_DEVICE()
            ' The API reads cb to learn the structure size; without it the call fails.
            tDisplayDevice.cb = Marshal.SizeOf(tDisplayDevice)  ' must be set!
            Dim Their_Devices As List(Of DISPLAY_DEVICE) = New List(Of DISPLAY_DEVICE)()
            iDevNum = 0

            ' First pass: a null device name lists the adapters, with indexes rising until the
            ' call returns 0.
            While EnumDisplayDevices(Nothing, CType(iDevNum, UInteger), tDisplayDevice, 0) <> 0
                Their_Devices.Add(tDisplayDevice)
                iDevNum += 1
            End While

            iDevNum = 0

            While iDevNum <= Their_Devices.Count - 1
                Dim yDisplayDevice As New DISPLAY_DEVICE()
                yDisplayDevice.cb = Marshal.SizeOf(yDisplayDevice)  ' must be set!
                ' Querying with the adapter name and index 0 gives the first monitor on that
                ' adapter. Flag 1 asks for the device interface name in DeviceID. The result
                ' is not checked, so every adapter from the first pass gets an entry.
                EnumDisplayDevices(Their_Devices(iDevNum).DeviceName, 0, yDisplayDevice, 1)
                ' The monitor query overwrites DeviceName with the monitor's name. DisplayName
                ' keeps the adapter name, which is the name the mode functions expect.
                yDisplayDevice.DisplayName = Their_Devices(iDevNum).DeviceName
                ScreensAndData.Add(yDisplayDevice)
                iDevNum = iDevNum + 1
            End While

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not IsNothing(ex.InnerException) Then
                    MyVplayer.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(Not IsNothing(ex.InnerException.InnerException), ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller("GetScreensAndData")))
                Else
                    MyVplayer.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller("GetScreensAndData")))
                End If
            End If
        End Try

        Return ScreensAndData
    End Function

End Class


''' <summary>
''' The lists start empty rather than Nothing, and version starts at 0, until loaded values
''' replace them.
''' </summary>
Public Class ConfigData
    Public Property playertype As String
    Public Property version As Integer = 0
    Public Property players As List(Of player) = New List(Of player)()
    Public Property displays As List(Of display) = New List(Of display)()
End Class
