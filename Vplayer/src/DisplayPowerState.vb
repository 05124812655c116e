''' <summary>
''' Holds one display's current and previous power state and when each change happened.
''' </summary>
Public Class DisplayPowerState
    Public Property id As String
    Public Property displayname As String
    Public Property state As String
    Public Property prevstate As String

    Public Property changeTime As Date
    Public Property prevChangeTime As Date
End Class
