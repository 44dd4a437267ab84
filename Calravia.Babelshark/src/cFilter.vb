''' <summary>
''' The key objects that one page (id and cid) of a context allows.
''' </summary>
Public Class cFilter
    Public Property PageId As Integer
    Public Property PageCid As Integer
    Public Property FilterKOs As New List(Of cFilterKO)
End Class
