''' <summary>
''' A control of a key object filter: a configurator key and the value it must hold.
''' </summary>
Public Class cFilterKOControl
    Public Property Keyconf As String
    Public Property Keyvalue As String
End Class
