''' <summary>
''' Popup position and size as public fields, which Newtonsoft serializes like properties.
''' </summary>
Public Class closePopupData
    Public version As Integer = 0 'version change marks a change of screen disp you dont have to close popupdialogs for displaying e.g. debug info when on startwindow you changed only width or items on kiosk screen
    Public position As String
    Public left As Integer
    Public top As Integer
    Public width As Integer
    Public height As Integer
    Public backgroundcolor As String

End Class
