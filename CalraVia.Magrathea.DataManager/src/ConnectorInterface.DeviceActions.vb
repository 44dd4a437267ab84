Imports CyneVex

' Devices and key objects: the insert, list and update actions that the public overloads of
' ConnectorInterface.BoxesAndDevices/.DeviceAndGatewayLists hand on to, and the helpers of the conversions and of DeviceCompare.
Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Adds a device of the catalogue to the project: a copy of the catalogue device with the given
    ''' system, AID, description, room and box (default room and box when Nothing) and configuration
    ''' mode (the first of the catalogue item's modes when Nothing) goes through ACTInsertDevice and into the cache.
    ''' </summary>
    Private Function ACTNewDeviceAction(ByVal ID_Device As Integer, ByVal ID_RT_SYSTEM As Integer?, ByVal AID As String, ByVal User_Descr As String,
                                        ByVal ID_RT_Room As Integer?, ByVal ID_RT_Box As Integer?, ByRef ID_RT_Device As Integer,
                                        ByVal ConfigMode As CyneVex.ConfigModeEnum?, ByVal ForcedID_RT_DEVICE As Boolean) As enRetriveNewDevice
        Ins2Log("NewDevice", "========= Start procedure =========")
        Try
            If Not lcLibInit Then Return enRetriveNewDevice.enLibNotInit
            If lcCacheBTInstallation Is Nothing OrElse lcCacheBtDevice Is Nothing Then Return enRetriveNewDevice.enProjectNotinitialise
            Dim Catalogue As CatalogueBTDevice = Nothing
            If ACTRetriveDeviceCatalogueDetail(ID_Device, Catalogue) <> enRetriveDeviceCatalogueDetail.enNoError Then Return enRetriveNewDevice.enNodata
            ' Every field below is read from the object that CloneObject returns, not from the
            ' object that ACTRetriveDeviceCatalogueDetail handed back.
            Catalogue = CType(CloneObject(Catalogue), CatalogueBTDevice)
            Dim Device As New BTDevice
            ' Each type contributes only the instance fields it declares itself, public and
            ' non-public, because of DeclaredOnly. SetValue needs Device to be an instance of both
            ' types; otherwise it throws and the Catch returns enGenericError.
            For Each T In {GetType(CatalogueBTDevice), GetType(ABaseDevice)}
                For Each Field In T.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    Field.SetValue(Device, Field.GetValue(Catalogue))
                Next
            Next
            ' FirstOrDefault gives a Model of 0 when lcDT_EN_DEVICE has no row for this ID_Device.
            Device.Model = (From Row In lcDT_EN_DEVICE.AsEnumerable Where CInt(Row("ID_DEVICE")) = ID_Device Select CInt(Row("ID_ITEM"))).FirstOrDefault
            ' When no system is given, ID_RT_System becomes 0.
            Device.ID_RT_System = ID_RT_SYSTEM.GetValueOrDefault
            Device.AID = If(AID, "")
            Device.User_Desc = If(User_Descr, "")
            Device.ID_RT_Room = If(ID_RT_Room.HasValue, ID_RT_Room.Value, lcDefaultID_RT_ROOM)
            Device.ID_RT_Box = If(ID_RT_Box.HasValue, ID_RT_Box.Value, lcDefaultID_RT_BOX)
            ' These are the configuration modes that the catalogue allows for this device.
            Dim Modes = (From Row In lcDT_CONFIG_MODEbyID_DEVICE.AsEnumerable Where CInt(Row("ID_DEVICE")) = ID_Device
                         Select CType(CInt(Row("CONFIG_MODE")), CyneVex.ConfigModeEnum)).ToList
            ' A mode is refused only when the catalogue lists some modes. For example, with Modes
            ' {1, 3} a requested 2 returns enConfigModeNotCompatible, but with an empty Modes list
            ' a requested 2 is kept.
            If ConfigMode.HasValue AndAlso Modes.Count > 0 AndAlso Not Modes.Contains(ConfigMode.Value) Then Return enRetriveNewDevice.enConfigModeNotCompatible
            ' With no mode requested and no catalogue modes, FirstOrDefault sets the enum value 0.
            Device.ConfigMode = If(ConfigMode.HasValue, ConfigMode.Value, Modes.FirstOrDefault)
            ' ID_RT_Device is filled ByRef by ACTInsertDevice. On any result other than enNoError
            ' the device never reaches the cache.
            Dim Result As enRetriveNewDevice = ACTInsertDevice(Device, ID_RT_Device, ForcedID_RT_DEVICE)
            If Result <> enRetriveNewDevice.enNoError Then Return Result
            ' Key objects take the device's ID_RT_Bus as it stands after ACTInsertDevice has run.
            For Each KO In Device.GetKeyObjects
                KO.ID_RT_Bus = Device.ID_RT_Bus
            Next
            lcCacheBtDevice.Add(Device)
            Return enRetriveNewDevice.enNoError
        Catch ex As Exception
            Ins2Log("NewDevice", ex.ToString)
            Return enRetriveNewDevice.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' The cached devices that meet every filter given (an empty string, Nothing or 0 filters nothing).
    ''' With ID_RT_KeyObject, KeyObjectOut gets that key object.
    ''' </summary>
    Private Function ACTListDeviceAction(ByVal Code As String, ByVal id_RT_Bus As Integer?, ByVal id_RT_System As Integer?, ByVal id_RT_Collection As Integer?,
                                         ByVal ID_RT_KeyObject As Integer?, ByVal ID_Family As Integer?, ByVal Brand As String, ByVal Line As String,
                                         ByVal Configuration_Mode As ConfigModeEnum, ByVal ID_RT_Box As Integer?, ByVal ID_RT_Room As Integer?,
                                         ByVal Is_Gateway As Boolean?, ByVal Is_Interface As Boolean?, ByVal KeyObject As Integer,
                                         ByRef KeyObjectOut As KeyObject, ByRef BTDevice As List(Of BTDevice)) As enListDevice
        Ins2Log("ListDevice", "========= Start procedure =========")
        Try
            If Not lcLibInit Then Return enListDevice.enLibNotInit
            If lcCacheBTInstallation Is Nothing OrElse lcCacheBtDevice Is Nothing Then Return enListDevice.enProjectNotinitialise
            BTDevice = New List(Of BTDevice)
            For Each Device In lcCacheBtDevice
                ' In VB string comparison Nothing equals "", so a Code of Nothing also filters
                ' nothing.
                If Code <> "" AndAlso Device.Code <> Code Then Continue For
                If id_RT_Bus.HasValue AndAlso Device.ID_RT_Bus <> id_RT_Bus.Value Then Continue For
                If id_RT_System.HasValue AndAlso Device.ID_RT_System <> id_RT_System.Value Then Continue For
                ' The family is compared as text, so an ID_Family of 12 matches only a
                ' Device_Family of "12".
                If ID_Family.HasValue AndAlso Device.Device_Family <> CStr(ID_Family.Value) Then Continue For
                If Brand <> "" AndAlso Device.Brand <> Brand Then Continue For
                If Line <> "" AndAlso Device.Line <> Line Then Continue For
                ' Callers that pass Nothing for Configuration_Mode arrive here with 0, which skips
                ' this filter.
                If Configuration_Mode <> 0 AndAlso Device.ConfigMode <> Configuration_Mode Then Continue For
                If ID_RT_Box.HasValue AndAlso Device.ID_RT_Box <> ID_RT_Box.Value Then Continue For
                If ID_RT_Room.HasValue AndAlso Device.ID_RT_Room <> ID_RT_Room.Value Then Continue For
                If Is_Gateway.HasValue AndAlso Device.Is_Gateway <> Is_Gateway.Value Then Continue For
                If Is_Interface.HasValue AndAlso Device.Is_Interface <> Is_Interface.Value Then Continue For
                ' All the key-object conditions must hold on the same key object, and the
                ' KeyObject number is compared with its Name as text.
                Dim KOs = Device.GetKeyObjects.Where(Function(k) (Not id_RT_Collection.HasValue OrElse k.ID_RT_Collection = id_RT_Collection.Value) AndAlso
                                                                 (Not ID_RT_KeyObject.HasValue OrElse k.ID_RT_Object = ID_RT_KeyObject.Value) AndAlso
                                                                 (KeyObject = 0 OrElse k.Name = CStr(KeyObject))).ToList
                ' A device is dropped only when some key-object filter is set and none of its key
                ' objects matches. With no such filter, devices that have no key objects still
                ' pass.
                If (id_RT_Collection.HasValue OrElse ID_RT_KeyObject.HasValue OrElse KeyObject <> 0) AndAlso KOs.Count = 0 Then Continue For
                If ID_RT_KeyObject.HasValue Then KeyObjectOut = KOs(0)
                BTDevice.Add(Device)
            Next
            ' BTDevice was replaced by a new list at the start, so on enNodata the caller gets an
            ' empty list. On the init failures above, the caller's list is left as it was.
            If BTDevice.Count = 0 Then Return enListDevice.enNodata
            Return enListDevice.enNoError
        Catch ex As Exception
            Ins2Log("ListDevice", ex.ToString)
            Return enListDevice.enGenericError
        End Try
    End Function

    ''' <summary>Writes AID, description, room and box (those given) of a device, then the cache.</summary>
    Private Function ACTUpdateDeviceAction(ByVal ID_RT_Device As Integer, ByVal AID As String, ByVal User_Descr As String,
                                           ByVal ID_RT_Room As Integer?, ByVal ID_RT_Box As Integer?) As enRetriveUpdateDevice
        Ins2Log("UpdateDevice", "========= Start procedure =========")
        Try
            If Not lcLibInit Then Return enRetriveUpdateDevice.enLibNotInit
            If lcCacheBTInstallation Is Nothing OrElse lcCacheBtDevice Is Nothing Then Return enRetriveUpdateDevice.enProjectNotinitialise
            ' ToList takes a snapshot of every cached entry with this ID, and each one is updated
            ' below.
            Dim Devices = lcCacheBtDevice.Where(Function(d) d.ID_RT_Device = ID_RT_Device).ToList
            If Devices.Count = 0 Then Return enRetriveUpdateDevice.enDataInputError
            ' When lcNoUpdateDB is set, the database is skipped and only the cache changes.
            If Not lcNoUpdateDB AndAlso lcSqlConnector.UpdateDevice(ID_RT_Device, AID, User_Descr, ID_RT_Room, ID_RT_Box) <> SqlConnector.enResultUpdateDevice.enNoError Then
                Return enRetriveUpdateDevice.enDataInputError
            End If
            For Each Device In Devices
                ' AID and description are written even when they are empty or Nothing. Only room
                ' and box keep their value when Nothing is passed.
                Device.AID = AID
                Device.User_Desc = User_Descr
                If ID_RT_Room.HasValue Then Device.ID_RT_Room = ID_RT_Room.Value
                If ID_RT_Box.HasValue Then Device.ID_RT_Box = ID_RT_Box.Value
                ' The "AID" configurator values change only for a non-empty AID.
                If AID <> "" Then
                    For Each Conf In Device.GetBTConfs.Where(Function(c) c.Name = "AID")
                        Conf.ConfValue = AID
                    Next
                End If
            Next
            Return enRetriveUpdateDevice.enNoError
        Catch ex As Exception
            Ins2Log("UpdateDevice", ex.ToString)
            Return enRetriveUpdateDevice.enGenericError
        End Try
    End Function

    ''' <summary>Changes the configuration mode of a device: a copy with the new mode goes through UpdateDevice(BTDevice).</summary>
    Private Function ACTUpdateDevice(ByVal ID_RT_Device As Integer, ByVal ConfigMode As CyneVex.ConfigModeEnum) As enRetriveUpdateDevice
        Dim Device As BTDevice = Nothing
        ' A failed read returns before ConfigMode is touched.
        Dim Read As enReadDeviceDetail = ACTReadDeviceDetail(ID_RT_Device, Device)
        If Read = enReadDeviceDetail.enNodata Then Return enRetriveUpdateDevice.enDataInputError
        ' This cast works by numeric value, so both enums must use the same numbers for these
        ' codes.
        If Read <> enReadDeviceDetail.enNoError Then Return CType(Read, enRetriveUpdateDevice)
        ' The mode is set on the Device that ACTReadDeviceDetail filled, and the BTDevice overload
        ' then writes it.
        Device.ConfigMode = ConfigMode
        Return ACTUpdateDevice(Device)
    End Function

    ''' <summary>
    ''' Writes the enabled flag, description, room and position of a key object; what is not given
    ''' (Nothing, or an empty string) keeps its value. Then the cache.
    ''' </summary>
    Private Function ACTUpdateKeyObjectAction(ByVal ID_RT_OBJECT As Integer, ByVal Enabled As Boolean?, ByVal User_Descr As String,
                                              ByVal ID_RT_Room As Integer?, ByVal Position As String) As enUpdateKeyObject
        ' Unlike the other actions, this one has no Try and logs nothing, so exceptions reach the
        ' caller.
        If Not lcLibInit Then Return enUpdateKeyObject.enLibNotInit
        If lcCacheBTInstallation Is Nothing OrElse lcCacheBtDevice Is Nothing Then Return enUpdateKeyObject.enProjectNotinitialise
        ' Key objects with this ID are collected from every cached device. The first one supplies
        ' the current values used as defaults.
        Dim KOs = (From D In lcCacheBtDevice From K In D.GetKeyObjects Where K.ID_RT_Object = ID_RT_OBJECT Select K).ToList
        If KOs.Count = 0 Then Return enUpdateKeyObject.enNodata
        Dim KO = KOs(0)
        Dim PositionConfs = KO.GetBTKConfs.Where(Function(c) c.Name = "POSITION").ToList
        Dim NewEnabled As Boolean = If(Enabled.HasValue, Enabled.Value, KO.Enable)
        Dim NewDescr As String = If(User_Descr <> "", User_Descr, KO.User_Descr)
        Dim NewRoom As Integer = If(ID_RT_Room.HasValue, ID_RT_Room.Value, KO.ID_RT_Room)
        ' The position comes from three places in order. A given Position wins; otherwise the
        ' first "POSITION" configurator of the first key object; otherwise KO.Position. For
        ' example, Position "" with a configurator value "L2" gives "L2".
        Dim NewPosition As String = If(Position <> "", Position, If(PositionConfs.Count > 0, PositionConfs(0).ConfValue, KO.Position))
        If Not lcNoUpdateDB AndAlso lcSqlConnector.UpdateKeyObject(ID_RT_OBJECT, NewEnabled, NewDescr, NewRoom, NewPosition) <> SqlConnector.enResultUpdateKeyObject.enNoError Then
            Return enUpdateKeyObject.enErrorDuringUpdate
        End If
        ' Every cached copy gets the same values, and only after the database write succeeded or
        ' was skipped.
        For Each K In KOs
            K.Enable = NewEnabled
            K.User_Descr = NewDescr
            K.ID_RT_Room = NewRoom
            K.Position = NewPosition
        Next
        ' Only the first key object's "POSITION" configurators are aligned.
        For Each Conf In PositionConfs
            Conf.ConfValue = NewPosition
        Next
        Return enUpdateKeyObject.enNoError
    End Function

    ''' <summary>Gives each key object of the device an icon of the catalogue for its key object: it keeps its own when it is one, else the first by subtype (0 when there is none).</summary>
    Private Sub AlignID_ICON4KO(ByVal Device As BTDevice)
        For Each KO In Device.GetKeyObjects
            ' Icons for this key-object name are ordered by SUBTYPE, so Icons(0) is the one with
            ' the lowest subtype.
            Dim Icons = (From Row In lcDT_AS_ICON_KO.AsEnumerable Where CStr(Row("KEY_OBJECT")) = KO.Name
                         Order By CInt(Row("SUBTYPE")) Select CInt(Row("ID_ICON"))).ToList
            ' For example, with icons {7 at subtype 1, 4 at subtype 2}, an ID_ICON of 4 is kept, 9
            ' becomes 7, and with no rows it becomes 0.
            If Not Icons.Contains(KO.ID_ICON) Then KO.ID_ICON = If(Icons.Count > 0, Icons(0), 0)
        Next
    End Sub

    ''' <summary>True when Value is a whole number, within MinValue..MaxValue unless both are equal.</summary>
    Private Function IsNumber(ByVal Value As Object, ByVal MinValue As Integer, ByVal MaxValue As Integer) As Boolean
        Dim Number As Integer
        ' Nothing or a decimal text such as "1.5" fails to parse and gives False.
        If Not Integer.TryParse(CStr(Value), Number) Then Return False
        ' For example, with bounds 0 and 0 any whole number passes, while "12" with bounds 1 and
        ' 10 fails.
        Return MinValue = MaxValue OrElse (Number >= MinValue AndAlso Number <= MaxValue)
    End Function

    ''' <summary>A key object configurator that the device receives: shown and not hidden.</summary>
    Private Function IsValidKOConfigurator(ByVal Conf As BTKConf) As Boolean
        ' Both flags must agree: the configurator must be visible and also not hidden.
        Return Conf.Visible AndAlso Not Conf.Hidden
    End Function

End Class

' Structures of the MHZ import of key object configurators (ConnectorInterface.ImportKeyObjectConfAndExport.vb).
Friend Structure Struct_Object
    Public ID_OBJECT As Integer
End Structure

Friend Structure Struct_DEVICE
    ''' <summary>
    ''' Struct_Object is a structure, so it is held by value and copied together with Struct_DEVICE.
    ''' </summary>
    Public Struct_Object As Struct_Object
    Public ID_SLOT As Integer
End Structure

Friend Structure Struct_CONF_OBJECT
    Public KEY_CONF As String
    ''' <summary>
    ''' Struct_KEY_PAR is only a nested type. Struct_CONF_OBJECT holds no field of it, just
    ''' KEY_CONF.
    ''' </summary>
    Friend Structure Struct_KEY_PAR
        Public PAR_CONF As String
    End Structure
End Structure
