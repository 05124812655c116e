Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.IO.Ports
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports System.Diagnostics.Tracing
Imports System.Text.Encodings.Web
Imports System.Text.Unicode
Imports System.Text.Json
Imports System.IO.Compression
Imports System.Text.Json.Nodes
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Media
Imports System.Drawing.Imaging
Imports Microsoft.Web.WebView2.WinForms
Imports System.Net.Http
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Runtime.InteropServices
Imports System.Linq.Expressions
Imports System.Runtime.InteropServices.WindowsRuntime


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class VplayerF
    Inherits Form

    ''' <summary>
    ''' Holds the components that Dispose releases when disposing is True.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Public ConfigFile As String
    Public ScreensFile As String
    Public hwFile As String
    Public keyboardFile As String
    Public CMDFile As String
    Public serialFile As String
    Public PlayerName As String
    Public PlayerID As String
    Public PlayerIP As String
    ''' <summary>
    ''' Player.Proxy decides whether GetHTTPClient goes through a proxy; while Player is Nothing,
    ''' GetHTTPClient returns Nothing.
    ''' </summary>
    Public Player As player
    Public ConfigData As ConfigData
    Public CEFSharpInitialized As Boolean
    Public URLprefix As String
    Public CDUrl As String
    Public Domain As String
    Public Customer As String
    Public CustomerUrl As String
    Public Devicename As String
    Public did As String
    Public syncContext As SynchronizationContext
    ''' <summary>
    ''' ClearUpdateErrorFile deletes every file lying directly in this folder, together with its
    ''' bitness subfolder.
    ''' </summary>
    Public UpdateDir As String
    Public ExeDir As String
    ''' <summary>
    ''' Names the subfolder of UpdateDir that ClearUpdateErrorFile deletes recursively.
    ''' </summary>
    Public bitness As String
    Public playerVersion As String

    ''' <summary>
    ''' Folder for the daily item-report files, one ending in _T.json and one in _D.json per day.
    ''' Writing into a missing folder throws, and the error is logged.
    ''' </summary>
    Public ItemReportPath As String
    ''' <summary>The date that names a day's item-report files, whatever the culture.</summary>
    Public Const ItemReportDateFormat As String = "dd.MM.yyyy"
    Public IpAddrFile As String
    Public PlayerMainWinTitle As String
    Public DisplaysWidth As Integer
    Public DisplaysHeight As Integer
    Public ClosePopupFFP As String

    ''' <summary>
    ''' GetDeviceCaps indexes for the physical pixel height and width of the device. Unlike the
    ''' logical size, they are not reduced by DPI scaling.
    ''' </summary>
    Private Const DESKTOPVERTRES As Integer = 117
    Private Const DESKTOPHORZRES As Integer = 118

    <DllImport("gdi32.dll")>
    Private Shared Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    End Function
    ''' <summary>
    ''' Call this first to get the count, then size the PHYSICAL_MONITOR array to exactly that count
    ''' for GetPhysicalMonitorsFromHMONITOR.
    ''' </summary>
    <DllImport("dxva2.dll", SetLastError:=True)>
    Public Shared Function GetNumberOfPhysicalMonitorsFromHMONITOR(ByVal hMonitor As IntPtr, ByRef pdwNumberOfPhysicalMonitors As UInt32) As Boolean
    End Function
    ''' <summary>
    ''' Fills the caller's array, sized by GetNumberOfPhysicalMonitorsFromHMONITOR, with physical
    ''' monitor handles and descriptions. The handles stay open until they are passed to
    ''' DestroyPhysicalMonitors.
    ''' </summary>
    <DllImport("dxva2.dll", SetLastError:=True)>
    Public Shared Function GetPhysicalMonitorsFromHMONITOR(ByVal hMonitor As IntPtr, ByVal dwPhysicalMonitorArraySize As UInt32, <Out()> ByVal pPhysicalMonitorArray As PHYSICAL_MONITOR()) As Boolean
    End Function
    ''' <summary>
    ''' Closes the handles in an array filled by GetPhysicalMonitorsFromHMONITOR. Pass the same
    ''' array and count, and do not use the handles afterwards.
    ''' </summary>
    <DllImport("dxva2.dll", SetLastError:=True)>
    Public Shared Function DestroyPhysicalMonitors(ByVal dwPhysicalMonitorArraySize As UInt32, ByVal pPhysicalMonitorArray As PHYSICAL_MONITOR()) As Boolean
    End Function

    ''' <summary>
    ''' The handle here is a physical monitor handle from GetPhysicalMonitorsFromHMONITOR, not an
    ''' HMONITOR. It returns False when the monitor does not answer over DDC/CI, so currentValue and
    ''' maxValue are valid only when it returns True.
    ''' </summary>
    <DllImport("dxva2.dll", SetLastError:=True)>
    Public Shared Function GetVCPFeatureAndVCPFeatureReply(ByVal hMonitor As IntPtr, ByVal code As Char, ByVal i As IntPtr, ByRef currentValue As UInt32, ByRef maxValue As UInt32) As Boolean
    End Function

    ''' <summary>
    ''' Usually called twice: once with length 0 to learn returnLength, then again with a buffer of
    ''' that size.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function GetTokenInformation(
            ByVal tokenHandle As IntPtr,
            ByVal tokenInformationClass As Integer,
            ByVal tokenInformation As IntPtr,
            ByVal tokenInformationLength As Integer,
            ByRef returnLength As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Shared, so there is one reference per process. It stays Nothing until assigned.
    ''' </summary>
    Public Shared Current As VplayerF = Nothing

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws. Components
        ' are released only when disposing is True.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(VplayerF))
        ButtonP = New Panel()
        ResetB = New Button()
        ActivateB = New Button()
        ScreenshotB = New Button()
        GoURLB = New Button()
        URLTB = New TextBox()
        ClearCacheB = New Button()
        SetFSB = New Button()
        F5B = New Button()
        RestartAppB = New Button()
        ExitB = New Button()
        AliveL = New Label()
        GetDisplayDataB = New Button()
        devtoolsB = New Button()
        BrowserP = New Panel()
        ClosePopupB = New Button()
        ButtonP.SuspendLayout()
        BrowserP.SuspendLayout()
        SuspendLayout()
        ' 
        ' ButtonP
        ' 
        ButtonP.BackColor = SystemColors.InactiveCaption
        ButtonP.Controls.Add(ResetB)
        ButtonP.Controls.Add(ActivateB)
        ButtonP.Controls.Add(ScreenshotB)
        ButtonP.Controls.Add(GoURLB)
        ButtonP.Controls.Add(URLTB)
        ButtonP.Controls.Add(ClearCacheB)
        ButtonP.Controls.Add(SetFSB)
        ButtonP.Controls.Add(F5B)
        ButtonP.Controls.Add(RestartAppB)
        ButtonP.Controls.Add(ExitB)
        ButtonP.Controls.Add(AliveL)
        ButtonP.Controls.Add(GetDisplayDataB)
        ButtonP.Controls.Add(devtoolsB)
        ButtonP.Dock = DockStyle.Bottom
        ButtonP.Location = New Point(0, 926)
        ButtonP.Margin = New Padding(0)
        ButtonP.Name = "ButtonP"
        ButtonP.Size = New Size(1627, 35)
        ButtonP.TabIndex = 0
        ' 
        ' ResetB
        ' 
        ResetB.AutoSize = True
        ResetB.Dock = DockStyle.Left
        ResetB.Location = New Point(944, 0)
        ResetB.Margin = New Padding(0)
        ResetB.Name = "ResetB"
        ResetB.Size = New Size(112, 35)
        ResetB.TabIndex = 14
        ResetB.Text = "Reset"
        ResetB.UseVisualStyleBackColor = True
        ' 
        ' ActivateB
        ' 
        ActivateB.AutoSize = True
        ActivateB.Dock = DockStyle.Right
        ActivateB.Location = New Point(688, 0)
        ActivateB.Margin = New Padding(0)
        ActivateB.Name = "ActivateB"
        ActivateB.Size = New Size(112, 35)
        ActivateB.TabIndex = 13
        ActivateB.Text = "Activate"
        ActivateB.UseVisualStyleBackColor = True
        ' 
        ' ScreenshotB
        ' 
        ScreenshotB.AutoSize = True
        ScreenshotB.Dock = DockStyle.Right
        ScreenshotB.Location = New Point(568, 0)
        ScreenshotB.Margin = New Padding(0)
        ScreenshotB.Name = "ScreenshotB"
        ScreenshotB.Size = New Size(120, 35)
        ScreenshotB.TabIndex = 11
        ScreenshotB.Text = "Screenshot"
        ScreenshotB.UseVisualStyleBackColor = True
        ' 
        ' GoURLB
        ' 
        GoURLB.Dock = DockStyle.Left
        GoURLB.Location = New Point(1056, 0)
        GoURLB.Margin = New Padding(0)
        GoURLB.Name = "GoURLB"
        GoURLB.Size = New Size(40, 35)
        GoURLB.TabIndex = 10
        GoURLB.Text = "Go"
        GoURLB.UseVisualStyleBackColor = True
        ' 
        ' URLTB
        ' 
        URLTB.Dock = DockStyle.Left
        URLTB.Font = New Font("Microsoft Sans Serif", 10F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        URLTB.Location = New Point(1096, 0)
        URLTB.Margin = New Padding(0)
        URLTB.Name = "URLTB"
        URLTB.Size = New Size(300, 26)
        URLTB.TabIndex = 9
        URLTB.Text = "http://google.de"
        ' 
        ' ClearCacheB
        ' 
        ClearCacheB.AutoSize = True
        ClearCacheB.Dock = DockStyle.Right
        ClearCacheB.Location = New Point(441, 0)
        ClearCacheB.Margin = New Padding(0)
        ClearCacheB.Name = "ClearCacheB"
        ClearCacheB.Size = New Size(127, 35)
        ClearCacheB.TabIndex = 8
        ClearCacheB.Text = "Clear Cache"
        ClearCacheB.UseVisualStyleBackColor = True
        ' 
        ' SetFSB
        ' 
        SetFSB.AutoSize = True
        SetFSB.Dock = DockStyle.Right
        SetFSB.Enabled = False
        SetFSB.Location = New Point(297, 0)
        SetFSB.Margin = New Padding(0)
        SetFSB.Name = "SetFSB"
        SetFSB.Size = New Size(144, 35)
        SetFSB.TabIndex = 3
        SetFSB.Text = "Set Fullscreen"
        SetFSB.UseVisualStyleBackColor = True
        SetFSB.Visible = False
        ' 
        ' F5B
        ' 
        F5B.AutoSize = True
        F5B.Dock = DockStyle.Right
        F5B.Location = New Point(230, 0)
        F5B.Margin = New Padding(0)
        F5B.Name = "F5B"
        F5B.Size = New Size(67, 35)
        F5B.TabIndex = 7
        F5B.Text = "F5"
        F5B.UseVisualStyleBackColor = True
        ' 
        ' RestartAppB
        ' 
        RestartAppB.AutoSize = True
        RestartAppB.Dock = DockStyle.Right
        RestartAppB.Location = New Point(106, 0)
        RestartAppB.Margin = New Padding(0)
        RestartAppB.Name = "RestartAppB"
        RestartAppB.Size = New Size(124, 35)
        RestartAppB.TabIndex = 6
        RestartAppB.Text = "Restart App"
        RestartAppB.UseVisualStyleBackColor = True
        ' 
        ' ExitB
        ' 
        ExitB.Dock = DockStyle.Right
        ExitB.Location = New Point(31, 0)
        ExitB.Margin = New Padding(0)
        ExitB.Name = "ExitB"
        ExitB.Size = New Size(75, 35)
        ExitB.TabIndex = 2
        ExitB.Text = "Exit"
        ExitB.UseVisualStyleBackColor = True
        ' 
        ' AliveL
        ' 
        AliveL.BackColor = Color.Red
        AliveL.Dock = DockStyle.Right
        AliveL.ForeColor = Color.Black
        AliveL.Location = New Point(0, 0)
        AliveL.Margin = New Padding(4, 0, 4, 0)
        AliveL.Name = "AliveL"
        AliveL.Padding = New Padding(7, 8, 0, 0)
        AliveL.Size = New Size(31, 35)
        AliveL.TabIndex = 12
        AliveL.Text = "0"
        ' 
        ' GetDisplayDataB
        ' 
        GetDisplayDataB.AutoSize = True
        GetDisplayDataB.Dock = DockStyle.Left
        GetDisplayDataB.Location = New Point(1396, 0)
        GetDisplayDataB.Margin = New Padding(0)
        GetDisplayDataB.Name = "GetDisplayDataB"
        GetDisplayDataB.Size = New Size(131, 35)
        GetDisplayDataB.TabIndex = 1
        GetDisplayDataB.Text = "Display Data"
        GetDisplayDataB.UseVisualStyleBackColor = True
        ' 
        ' devtoolsB
        ' 
        devtoolsB.Dock = DockStyle.Left
        devtoolsB.Location = New Point(1527, 0)
        devtoolsB.Margin = New Padding(0)
        devtoolsB.Name = "devtoolsB"
        devtoolsB.Size = New Size(100, 35)
        devtoolsB.TabIndex = 0
        devtoolsB.Text = "DevTools"
        devtoolsB.UseVisualStyleBackColor = True
        ' 
        ' BrowserP
        ' 
        BrowserP.AutoSize = True
        BrowserP.BackColor = Color.Transparent
        BrowserP.BackgroundImageLayout = ImageLayout.Center
        BrowserP.Controls.Add(ClosePopupB)
        BrowserP.Dock = DockStyle.Fill
        BrowserP.Location = New Point(0, 0)
        BrowserP.Margin = New Padding(4, 5, 4, 5)
        BrowserP.Name = "BrowserP"
        BrowserP.Size = New Size(1627, 926)
        BrowserP.TabIndex = 1
        ' 
        ' ClosePopupB
        ' 
        ClosePopupB.BackColor = Color.White
        ClosePopupB.BackgroundImage = CType(resources.GetObject("ClosePopupB.BackgroundImage"), Image)
        ClosePopupB.BackgroundImageLayout = ImageLayout.Zoom
        ClosePopupB.FlatAppearance.BorderSize = 0
        ClosePopupB.FlatStyle = FlatStyle.Flat
        ClosePopupB.ForeColor = SystemColors.Control
        ClosePopupB.Location = New Point(0, 0)
        ClosePopupB.Margin = New Padding(0)
        ClosePopupB.Name = "ClosePopupB"
        ClosePopupB.Size = New Size(150, 150)
        ClosePopupB.TabIndex = 0
        ClosePopupB.UseVisualStyleBackColor = False
        ClosePopupB.Visible = False
        ' 
        ' VplayerF
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        AutoValidate = AutoValidate.EnableAllowFocusChange
        BackColor = Color.Black
        CausesValidation = False
        ClientSize = New Size(1627, 961)
        Controls.Add(BrowserP)
        Controls.Add(ButtonP)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(4, 5, 4, 5)
        Name = "VplayerF"
        StartPosition = FormStartPosition.Manual
        Text = "VplayerF"
        ButtonP.ResumeLayout(False)
        ButtonP.PerformLayout()
        BrowserP.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>
    ''' Fills the form above the bottom-docked ButtonP and hosts ClosePopupB. StartWinApp suspends
    ''' and resumes its layout around starting a program.
    ''' </summary>
    Friend WithEvents BrowserP As Panel
    ''' <summary>
    ''' Bottom strip of service buttons, 35 pixels high. The buttons dock left or right inside it,
    ''' so their order in Controls decides where each one sits.
    ''' </summary>
    Friend WithEvents ButtonP As Panel
    Friend WithEvents ExitB As Button
    Friend WithEvents GetDisplayDataB As Button
    Friend WithEvents devtoolsB As Button
    Friend WithEvents BaseFLP As FlowLayoutPanel
    Friend WithEvents SetFSB As Button
    Friend WithEvents RestartAppB As Button
    Friend WithEvents F5B As Button
    Friend WithEvents ClearCacheB As Button
    Friend WithEvents GoURLB As Button
    Friend WithEvents URLTB As TextBox
    Friend WithEvents ScreenshotB As Button
    Friend WithEvents AliveL As Label
    Friend WithEvents ActivateB As Button
    Friend WithEvents ResetB As Button
    ''' <summary>
    ''' Hidden flat 150 by 150 button at the top-left corner of BrowserP, showing an image from the
    ''' form's resources.
    ''' </summary>
    Friend WithEvents ClosePopupB As Button

    ''' <summary>
    ''' Returns without waiting for the target window, so a hung window cannot block this thread.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function ShowWindowAsync(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Windows may refuse the request, for example when another process owns the foreground; the
    ''' window then only flashes in the taskbar.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' hWndInsertAfter chooses the Z-order position, and uFlags combines SWP_ values such as the
    ''' ones below.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' SendMessage waits until the target window has handled the message; PostMessage only queues
    ''' it and returns at once.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParamt As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Returns False when the message could not be queued, for example when the target's queue is
    ''' full.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function PostMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Values for the nCmdShow argument of ShowWindowAsync.
    ''' </summary>
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2
    Private Const SW_SHOWMAXIMIZED As Integer = 3

    ''' <summary>
    ''' Or-ed together (&amp;H3), these make SetWindowPos ignore X, Y, cx and cy and change only the
    ''' Z-order, for example to or from topmost.
    ''' </summary>
    Private Const SWP_NOSIZE = &H1
    Private Const SWP_NOMOVE = &H2

End Class
