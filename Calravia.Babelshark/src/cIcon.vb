''' <summary>
''' An icon of the catalogue, with its small (24x24) and large (48x48) image files.
''' </summary>
<Serializable>
Public Class cIcon
    Public Property Id_Icon As Integer
    ''' <summary>The key object subtype that the icon stands for, where it is one of a key object's icons.</summary>
    Public Property SubType As Integer
    Public Property Description As String
    Public Property FileNameSmall As String
    Public Property FileNameLarge As String
End Class
