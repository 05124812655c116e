''' <summary>
''' Plain data holders with no logic of their own: a SerialFile carries a version and a list of
''' scomm serial port definitions, and each scomm holds connection settings, line terminators and a
''' list of Command entries, whose target entries carry parameter and value pairs in datas.
''' </summary>
Public Class SerialFile
    ''' <summary>
    ''' Stays -1 when nothing assigns it, so a value of -1 means no version was set.
    ''' </summary>
    Public Property version As Integer = -1
    ''' <summary>
    ''' Has no initializer, so it is Nothing until assigned; commands below behaves the same, unlike
    ''' Targets and datas2send.
    ''' </summary>
    Public Property serials As List(Of scomm)
End Class

Public Class scomm
    Public Property pid As String ' Pay attention, the Serial doesn't recognize the difference between upper and lower case
    Public Property Name As String
    Public Property Description As String
    Public Property Comport As String
    Public Property Baudrate As Integer
    Public Property Databits As Integer
    Public Property Parity As String ' Enum System.IO.Ports.Parity { Even = 2, Mark = 3, None = 0, Odd = 1, Space = 4 }
    Public Property Stopbits As Integer ' Enum System.IO.Ports.StopBits { None = 0, One = 1, OnePointFive = 3, Two = 2 }

    Public Property Protocol As String
    Public Property Handshake As String
    Public Property SendEOL As String 'End Of Line
    Public Property ReceiveEOL As String 'End Of Line

    Public Property commands As List(Of Command)

    Public Class Command
        Public Property Name As String
        Public Property Description As String
        Public Property ReadCommand As String
        Public Property isRead As Boolean
        Public Property isWrite As Boolean
        Public Property cid As String
        Public Property TEvent As String
        Public Property Target As String
        Public Property Parameter As String
        Public Property Fixvalue As String
        Public Property Valuerule As String
        Public Property Valueconvert As String
        Public Property StartCommand As String
        Public Property EndCommand As String
        Public Property log As Boolean = False
        Public Property logvalue As String = ""
        ''' <summary>
        ''' Defaults to 0, as does iTick, which has no initializer.
        ''' </summary>
        Public Property intervall As Integer = 0
        Public Property iTick As Integer
        'runtime variable
        Public Property canLog As Boolean = False
        ''' <summary>
        ''' Starts as an empty list, so items can be added without creating it first; datas2send
        ''' does the same.
        ''' </summary>
        Public Property Targets As New List(Of target)
    End Class

    Public Class target
        Public Property type As String ',targets, plugin, bt, etc
        Public Property eventid As String
        Public Property datas2send As New List(Of datas)
    End Class

    Public Class datas
        Public Property parameter As String
        Public Property value As String
    End Class

End Class
