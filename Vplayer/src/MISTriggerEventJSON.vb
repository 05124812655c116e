''' <summary>
''' Holds three string fields, teid, teparameter and tevalue, unset after construction.
''' </summary>
Public Class MISTriggerEventJSON

    Public teid As String
    Public teparameter As String
    Public tevalue As String
    Public Sub New()

    End Sub
End Class
