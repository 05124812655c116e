Public Class deviceMode

    Public Property id As Integer
    ''' <summary>
    ''' Unsigned, so negative numbers in the JSON cannot be read into these fields.
    ''' </summary>
    Public Property width As UInteger '/* screen width */
    Public Property height As UInteger '/* screen height */
    Public Property frequency As UInteger '/* display frequency */
    Public Property flags As UInteger '/* see flags below */
    Public Property bitsperpel As UInteger '/* color depth in bits */
End Class
