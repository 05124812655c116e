''' <summary>
''' Pairs a version number, default zero, with an initially empty hwscreen list.
''' </summary>
Public Class ConfigScreens

    Public Property version As Integer = 0
    Public Property allScreens As New List(Of hwscreen)
End Class
