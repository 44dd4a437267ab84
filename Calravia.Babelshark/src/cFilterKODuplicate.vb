''' <summary>
''' A configurator key for which a device of the filtered key object is shown once more.
''' </summary>
Public Class cFilterKODuplicate
    Public Property Keyconf As String
End Class
