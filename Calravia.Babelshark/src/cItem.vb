''' <summary>
''' An entry of a combo box of the pane: the value it stands for and the text shown.
''' </summary>
Public Class cItem
    Public Property Value As String
    Public Property Description As String
End Class
