''' <summary>
''' Bundles item and device Guids, itemtitle, startdate string and a tts Double.
''' </summary>
Public Class IRJSON
    Public itemid As Guid
    Public tts As Double
    Public itemtitle As String
    Public startdate As String
    Public deviceid As Guid
    Public Sub New()

    End Sub
End Class
