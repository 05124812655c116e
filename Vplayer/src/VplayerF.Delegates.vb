' Declares the delegate types that the VplayerF form uses to pass around callbacks, and the
' PHYSICAL_MONITOR interop structure. Most delegates are Subs that take a WebView2 control, a
' string identifier or parameter, a Boolean or an Integer. Three return tasks so callers can await
' them. The structure lays out a monitor handle followed by a fixed-size description buffer,
' matching a native memory layout.
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    Public Delegate Sub CefBToBackDelegate(cefbrowser As WebView2)
    Public Delegate Sub CefBToFrontDelegate(cefbrowser As WebView2)
    Public Delegate Sub ChangeCursorDelegate(hide As Boolean)
    Public Delegate Sub ClosePopupAddDelegate(cefbrowser As WebView2)
    Public Delegate Sub ClosePopupRemoveDelegate(url As String)
    ''' <summary>
    ''' Targets a CoreWebView2Frame, an iframe inside a WebView2 page, and returns Task(Of Boolean)
    ''' so the awaited outcome reports success or failure.
    ''' </summary>
    Public Delegate Function ExecuteMacro4iframeDelegate(wv2IFrame As CoreWebView2Frame, parameter As String) As Task(Of Boolean)
    Public Delegate Sub HideChrome4URLDelegate(id As String)
    Public Delegate Sub MakeCosPlayerTopMostDelegate()

    ''' <summary>
    ''' Sequential layout keeps the fields in declared order when marshaled, and CharSet Unicode
    ''' treats characters as UTF-16.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure PHYSICAL_MONITOR
        ''' <summary>
        ''' IntPtr makes the handle pointer-sized on both 32-bit and 64-bit processes.
        ''' </summary>
        Public hPhysicalMonitor As IntPtr

        ''' <summary>
        ''' ByValArray embeds the array inline as &amp;H80 (128) two-byte U2 elements, which is 256
        ''' bytes, rather than marshaling it as a pointer.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H80, ArraySubType:=UnmanagedType.U2)>
        Public szPhysicalMonitorDescription As Char()
    End Structure

    Public Delegate Sub RefreshChrome4URLDelegate(id As String)
    Public Delegate Sub SetAliveLabelDelegate(ppc As Integer)
    Public Delegate Sub SetCosPlayerStateDelegate(parameter As String)
    Public Delegate Sub SetWindowsDisplayStateDelegate(state As Integer)
    Public Delegate Sub ShowChrome4URLDelegate(id As String)
    Public Delegate Sub StartChrome4URLDelegate(parameter As String)
    Public Delegate Sub StartWinAppDelegate(parameter As String)
    ''' <summary>
    ''' Returns Task rather than being a Sub, so the stop can be awaited before continuing.
    ''' </summary>
    Public Delegate Function StopBrowserDelegate() As Task
    Public Delegate Function StopCEFDelegate() As Task
    Public Delegate Sub StopChrome4URLDelegate(id As String)
    Public Delegate Sub StopWinAppDelegate(parameter As String)
End Class
