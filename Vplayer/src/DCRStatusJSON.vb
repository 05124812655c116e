''' <summary>
''' All fields start as empty strings, so none serializes as null.
''' </summary>
Public Class DCRStatusJSON
    Public cr_reloadtimestamp As String = ""  'timestamp of last reload of the appraiser , so not to much reloads happen
    Public cr_error As String = ""
    Public cr_errortimestamp As String = ""
    Public cr_started As String = ""
End Class
