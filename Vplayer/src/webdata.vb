''' <summary>
''' Groups eleven string properties, each Nothing until assigned, among them XML, RSSFeedPath,
''' RSSFeedName, UserID, An, CC, BCC, Betreff and hash.
''' </summary>
Public Class WebData
    Public Property XML As String
    Public Property RSSFeedPath As String
    Public Property RSSFeedName As String
    Public Property UserID As String
    Public Property An As String
    Public Property CC As String
    Public Property BCC As String
    Public Property Betreff As String
    Public Property CommentID As String
    Public Property Customer As String
    Public Property hash As String
End Class
