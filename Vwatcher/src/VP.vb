''' <summary>
''' Plain data holders for player processes: VplayerP keeps one process with its start settings and
''' flags, and MultiVplayerP groups several processes with one VplayerP.
''' </summary>
Public Class VplayerP
    Property VPProcess As New Process()
    Property VPProcessHandle As IntPtr
    Property VPProcessID As Integer
    Property VPrun As Boolean = False
    Property IsChecked As Boolean = False

    Property FileName As String
    Property Playername As String
    Property Arguments As String

End Class
Public Class MultiVplayerP
    ''' <summary>
    ''' Each instance gets its own list, which starts empty rather than null.
    ''' </summary>
    Property VPProcessList As New List(Of System.Diagnostics.Process)
    Property IsChecked As Boolean = False
    Property IsMulti As Boolean = False
    Property Playername As String

    Public Vplayer As VplayerP

End Class
