' Managed mirror of the Win32 DEVMODE structure and its POINTL member, shaped so the interop
' marshaller can copy it to and from native memory. Sequential layout and the MarshalAs size on
' every field fix each field's width and order, so reordering, removing or retyping any field
' shifts every later offset and breaks the native layout.
Imports System.Runtime.InteropServices


<StructLayout(LayoutKind.Sequential)>
Public Structure Devmode
    ''' <summary>
    ''' No CharSet is given, so the default Ansi marshalling applies and this name occupies a fixed
    ''' 32-byte inline buffer; longer strings are cut to fit.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmDeviceName As String
    <MarshalAs(UnmanagedType.U2)> Public dmSpecVersion As UShort
    <MarshalAs(UnmanagedType.U2)> Public dmDriverVersion As UShort
    ''' <summary>
    ''' No constructor sets dmSize, so a new value holds 0 here until the caller assigns it.
    ''' </summary>
    <MarshalAs(UnmanagedType.U2)> Public dmSize As UShort
    <MarshalAs(UnmanagedType.U2)> Public dmDriverExtra As UShort
    <MarshalAs(UnmanagedType.U4)> Public dmFields As UInteger
    ''' <summary>
    ''' Pointl is two 4-byte integers, so together with the two UInteger fields after it this region
    ''' spans 16 bytes, matching the display form of the native union at this offset.
    ''' </summary>
    Public dmPosition As Pointl
    <MarshalAs(UnmanagedType.U4)> Public dmDisplayOrientation As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmDisplayFixedOutput As UInteger
    <MarshalAs(UnmanagedType.I2)> Public dmColor As Short
    <MarshalAs(UnmanagedType.I2)> Public dmDuplex As Short
    <MarshalAs(UnmanagedType.I2)> Public dmYResolution As Short
    <MarshalAs(UnmanagedType.I2)> Public dmTTOption As Short
    <MarshalAs(UnmanagedType.I2)> Public dmCollate As Short
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmFormName As String
    <MarshalAs(UnmanagedType.U2)> Public dmLogPixels As UShort
    <MarshalAs(UnmanagedType.U4)> Public dmBitsPerPel As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmPelsWidth As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmPelsHeight As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmDisplayFlags As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmDisplayFrequency As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmICMMethod As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmICMIntent As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmMediaType As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmDitherType As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmReserved1 As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmReserved2 As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmPanningWidth As UInteger
    <MarshalAs(UnmanagedType.U4)> Public dmPanningHeight As UInteger
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure Pointl
    <MarshalAs(UnmanagedType.I4)> Public x As Integer
    <MarshalAs(UnmanagedType.I4)> Public y As Integer
End Structure
