''' <summary>
''' Holds one player's settings, with every default applied at construction. name starts as player0,
''' and display starts as group0, the same value display.name starts with. MissingPongCount starts
''' at 10, Check4UpdateInterval at 180 and CheckBrowserSizeIntervall at -1, while TopLeftX,
''' TopLeftY, Width, Height and RemoteDebuggingPort start at 0. Proxy, ProxyIP and ProxyPort start
''' as empty strings and the remaining strings stay Nothing. ForceDisplaySettings and
''' StartWCFService start False, every other flag starts True, and clas begins as an empty cla list.
''' </summary>
Public Class player
    Public Property name As String = "player0"
    Public Property loadurl As String
    Public Property display As String = "group0"
    Public Property MISErrorPath As String
    Public Property BCachePath As String
    Public Property BLogPath As String
    Public Property MissingPongCount As Integer = 10
    Public Property Check4UpdateInterval As Integer = 180
    Public Property EnableHighDPISupport As Boolean = True
    Public Property EnableDisplayInterrupt As Boolean = True
    Public Property ForceDisplaySettings As Boolean = False
    Public Property EnumDisplays As Boolean = True
    Public Property OnOffDisplayProcess As String = "windows"
    Public Property CheckBrowserSizeIntervall As Integer = -1
    Public Property RemoteDebuggingPort As Integer
    Public Property LogSeverity As String
    Public Property StartWCFService As Boolean = False
    Public Property ActionServer As String
    Public Property UseWinFullScreen As Boolean = True
    Public Property UseAdjustFullScreen As Boolean = True
    Public Property TopLeftX As Integer
    Public Property TopLeftY As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Proxy As String = ""
    Public Property ProxyIP As String = ""
    Public Property ProxyPort As String = ""
    Public Property enableConfigManagement As Boolean = True
    Public Property clas As New List(Of cla)

End Class
