''' <summary>
''' A row of the pane: one key object of a device of the plant (or, in the list by group, one
''' group of it), with what the grid and the conversion to the project read.
''' </summary>
<Serializable>
Public Class cDeviceSource
    Public Property GUID As Guid
    Public Property ParentGUID As Guid
    Public Property ID_RT_DEVICE As Integer
    Public Property ID_RT_OBJECT As Integer
    Public Property Key_Object As Integer
    Public Property ID_ICON As Integer
    Public Property ID_GROUP As Integer
    Public Property GroupDescri As String
    Private lcControlledGroup As Object
    ''' <summary>
    ''' What the filters match: the key object (as text) of a device row. A row of the list by
    ''' group sets none: it stands for the device row of its GUID.
    ''' </summary>
    Public Property ControlledGroup As Object
        Get
            Return If(lcControlledGroup, GUID)
        End Get
        Set(value As Object)
            lcControlledGroup = value
        End Set
    End Property
    Public Property DeviceName As String
    Public Property DeviceCode As String
    Public Property DeviceDescription As String
    Public Property System As String
    Public Property Bus As String
    Public Property Room As String
    Public Property Interface_Address As String
    Public Property KeyConfDuplicate As String
    Public Property GeneralFlag As Boolean
    Public Property KConf As New Dictionary(Of String, String)
    Public Property PagesContext As New List(Of cPageContext)
    Public Property AvailableIcon As New List(Of cIcon)
    Public Property AvailableIconFromDb As New List(Of cIcon)
End Class
