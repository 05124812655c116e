''' <summary>
''' Holds eleven public string status fields, each Nothing until assigned, because the empty
''' constructor sets none of them.
''' </summary>
Public Class DStatusJSON
    Public isonline As String
    Public splash As String
    Public gnews As String
    Public logmessage As String
    Public lnews As String
    Public wetter As String
    Public manifest As String
    Public readfileerror As String
    Public feedempty As String
    Public folienget As String
    Public folienrefresh As String
    Public Sub New()

    End Sub
End Class
