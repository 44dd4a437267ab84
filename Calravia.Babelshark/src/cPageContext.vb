''' <summary>
''' A page of the project that a device is shown on, found by its id and cid, with the icons the
''' device may take there.
''' </summary>
<Serializable>
Public Class cPageContext
    Public Property PageId As Integer
    Public Property PageCId As Integer
    Public Property ControlId As Integer
    Public Property AvailableIcon As New List(Of cIcon)

    ''' <summary>The page id under the name that the context calls use.</summary>
    Public Property ID As Integer
        Get
            Return PageId
        End Get
        Set(value As Integer)
            PageId = value
        End Set
    End Property

    ''' <summary>The page cid under the name that the context calls use.</summary>
    Public Property CID As Integer
        Get
            Return PageCId
        End Get
        Set(value As Integer)
            PageCId = value
        End Set
    End Property
End Class
