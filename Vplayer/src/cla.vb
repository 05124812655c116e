''' <summary>
''' One parameter/value string pair; player keeps a list of these in clas.
''' </summary>
Public Class cla
    Public Property parameter As String
    Public Property value As String
End Class
