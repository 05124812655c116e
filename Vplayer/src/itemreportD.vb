''' <summary>
''' Record keyed by day and by item and device Guids, with itemtitle and a nullable dtime.
''' </summary>
Public Class ItemReportD

    Public Property day As DateTime
    Public Property itemid As Guid
    Public Property deviceid As Guid
    Public Property dtime As Nullable(Of Integer)
    Public Property itemtitle As String
End Class
