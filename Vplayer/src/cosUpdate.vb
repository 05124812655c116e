''' <summary>
''' Pairs version and URL records for the coswatcher and cosplayer entries, each a nested
''' syvelioUpdateInfo.
''' </summary>
Public Class cosUpdate
    Public Property coswatcher As syvelioUpdateInfo
    Public Property cosplayer As syvelioUpdateInfo
    Public Class syvelioUpdateInfo
        Public Property version As String
        Public Property url As String
    End Class
End Class
