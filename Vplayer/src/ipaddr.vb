''' <summary>
''' Maps one dnsname to a list of IP strings that starts empty.
''' </summary>
Public Class ipaddr

    Public dnsname As String
    Public ips As New List(Of String)

End Class
