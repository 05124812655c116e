''' <summary>
''' Wraps a single string in property d, Nothing until assigned.
''' </summary>
Public Class RespString
    Public Property d As String
End Class
