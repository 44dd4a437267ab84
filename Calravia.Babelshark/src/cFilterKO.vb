''' <summary>
''' The key object that a page allows, with its controls and duplicates.
''' </summary>
Public Class cFilterKO
    Public Property KO As Integer
    Public Property FilterIconVisible As Integer
    Public Property FilterKOControls As New List(Of cFilterKOControl)
    Public Property FilterKODuplicate As New List(Of cFilterKODuplicate)
End Class
