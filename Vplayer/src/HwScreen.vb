''' <summary>
''' One physical screen as read from the hardware, with its own list of modes.
''' </summary>
Public Class hwscreen
    Public Property name As String 'the readable name e.g.
    Public Property id As String '0 for first readable from hardware, but can be changed to be as stable as possible
    Public Property primary As Boolean
    Public Property width As Integer
    Public Property height As Integer
    Public Property boundswidth As Integer
    Public Property boundsheight As Integer
    Public Property x As Integer
    Public Property y As Integer
    Public Property sclX As Single
    Public Property sclY As Single
    Public Property devicename As String
    Public Property DisplayName As String
    Public Property frequency As UInteger
    Public Property bitsperpel As UInteger
    Public Property deviceid As String
    Public Property devicestring As String
    Public Property active As Boolean
    ''' <summary>
    ''' Orientation is given by landscape and normalrotate together; both default to True.
    ''' </summary>
    Public Property landscape As Boolean = True
    Public Property normalrotate As Boolean = True 'was "querformat" before, but this cannot be used to distinguish normal rotation for rot180 and rot0 , so I use true/false
    Public Property modeid As Integer
    ''' <summary>
    ''' Starts empty, so a screen without modes still gives a list, not Nothing.
    ''' </summary>
    Public Property devicemodi As New List(Of deviceMode)


End Class
