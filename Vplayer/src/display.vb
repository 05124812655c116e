''' <summary>
''' A display group; its default name matches the default of player.display.
''' </summary>
Public Class display
    Public Property name As String = "group0"
    Public Property description As String
    Public Property GroupHW As String = "0" 'if a group is build on different screens -1 stands for automatic selection GroupHw in VplayerInit.vb e.g. -1 would select the second screen because it was added later; -2 selects the smallest screen 
    Public Property GroupFormat As String = "querformat"  'default is rotate normal because were used to it
    ''' <summary>
    ''' The four adjustfs values stay 0 when absent from the JSON.
    ''' </summary>
    Public Property leftadjustfs As Integer = 0
    Public Property rightadjustfs As Integer = 0
    Public Property topadjustfs As Integer = 0
    Public Property bottomadjustfs As Integer = 0

End Class
