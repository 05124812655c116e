''' <summary>
''' Holds nullable clicks for an item and device Guid at a clicktime string, plus itemtitle.
''' </summary>
Public Class ItemReportT
    Public Property clicktime As String
    Public Property itemid As Guid
    Public Property deviceid As Guid
    Public Property clicks As Nullable(Of Integer)
    Public Property itemtitle As String
End Class
