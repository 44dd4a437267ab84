Imports CyneVex
Imports CalraVia.Core.Asynch
Imports System.IO

' Load of a saved project, and the group, box and aux updates of the plant structure.
Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Opens a saved project: the file is copied to PathWorking as &lt;guid&gt;.db (unless it is that file),
    ''' opened, and the plant cache is rebuilt from it. ProjectGuid gets the project's Guid.
    ''' </summary>
    Private Function ACTLoadProject(ByVal FileName As String, ByRef ProjectGuid As Guid) As enLoadProject
        Ins2Log("LoadProject", "========= Start procedure =========")
        Try
            ' The library check comes before the file check, so an uninitialised library reports
            ' enLibNotInit even when the file is missing. Nothing is closed or changed until both
            ' checks pass.
            If Not lcLibInit Then Return enLoadProject.enLibNotInit
            If Not File.Exists(FileName) Then Return enLoadProject.enFileNotFound

            ' Any connection to the current project is dropped first. If the new file then fails
            ' to open, the call returns with no project connection, while lcCacheBTInstallation
            ' and lcProjectGuid still hold the previous project.
            lcSqlConnector.CloseConnectionProject()
            If Not lcSqlConnector.OpenConnectionProject(FileName) Then Return enLoadProject.enErrorOpenDBProject
            Dim DSProject As DataSet = Nothing
            lcSqlConnector.GetProjectData(DSProject)
            ' Only the first row of RT_APARTMENT_FUNCTIONS is read. A missing table or zero rows
            ' is reported as enNodata before anything is copied.
            If DSProject Is Nothing OrElse DSProject.Tables("RT_APARTMENT_FUNCTIONS") Is Nothing _
               OrElse DSProject.Tables("RT_APARTMENT_FUNCTIONS").Rows.Count = 0 Then Return enLoadProject.enNodata
            Dim Apartment As DataRow = DSProject.Tables("RT_APARTMENT_FUNCTIONS").Rows(0)
            ' PROJECT_ID must be a string in a Guid format. Otherwise the constructor throws and
            ' the Catch returns enGenericError.
            Dim Guid As Guid = New Guid(CStr(Apartment("PROJECT_ID")))

            Dim DBOnCopyPath As String = Path.Combine(_PathWorking, Guid.ToString & ".db")
            ' Both paths are made absolute and upper-cased, so the comparison ignores case and
            ' relative forms. Loading PathWorking's own <guid>.db file again skips the copy and
            ' keeps the connection opened above.
            If Path.GetFullPath(DBOnCopyPath).ToUpper <> Path.GetFullPath(FileName).ToUpper Then
                lcSqlConnector.CloseConnectionProject()
                ' The overwrite flag replaces an earlier working copy with the same Guid. After
                ' the reopen below, all later reads and writes go to the working copy, not to the
                ' file the caller passed.
                File.Copy(FileName, DBOnCopyPath, True)
                If Not lcSqlConnector.OpenConnectionProject(DBOnCopyPath) Then Return enLoadProject.enErrorOpenDBProject
            End If

            ' From here the previous project's state is replaced. A failure in the loads below
            ' still returns an error, but the new Guid and a new, partly filled cache are already
            ' in place.
            lcID_APARTMENT = CInt(Apartment("ID_APARTMENT"))
            lcProjectGuid = Guid
            lcCacheBTInstallation = New CyneVex.BTInstallation
            lcCacheBTInstallation.ID_Project = Guid.ToString
            lcCacheBTInstallation.Name = If(IsDBNull(Apartment("DESCR")), "", CStr(Apartment("DESCR")))
            lcCacheBTInstallation.Type = "1"
            lcCacheBtDevice = New SafeObservableCollection(Of BTDevice)

            Dim DS As DataSet = Nothing
            If lcSqlConnector.LoadInstallation(DS) <> SqlConnector.enLoadInstallation.enNoError Then Return enLoadProject.enProjectErrorLoading
            LoadInstallationCache(DS)
            If Not LoadStaticDataFromProject() Then Return enLoadProject.enProjectErrorLoading

            ' The ByRef Guid is written only on success. Every earlier return leaves the caller's
            ' value untouched.
            ProjectGuid = Guid
            Ins2Log("LoadProject", "Procedure Ok")
            Return enLoadProject.enNoError
        Catch ex As Exception
            Ins2Log("LoadProject", ex.ToString)
            Return enLoadProject.enGenericError
        End Try
    End Function

    ''' <summary>The rows of a table of the installation; LoadInstallation leaves empty tables out.</summary>
    Private Shared Function InstallationRows(ByVal DS As DataSet, ByVal Table As String) As IEnumerable(Of DataRow)
        ' A missing table gives an empty array, so every loop in LoadInstallationCache that reads
        ' that table runs zero times.
        If DS.Tables(Table) Is Nothing Then Return New DataRow() {}
        Return DS.Tables(Table).AsEnumerable
    End Function

    ''' <summary>
    ''' Returns Nothing for a column the table lacks or for a DBNull value. The callers' conversions
    ''' then give 0 for CInt, False for CBool and Nothing for CStr, so optional columns get
    ''' defaults. Columns read directly with Row(...) must exist and be non-null, or the conversion
    ''' throws.
    ''' </summary>
    Private Shared Function RowValue(ByVal Row As DataRow, ByVal Column As String) As Object
        If Not Row.Table.Columns.Contains(Column) OrElse IsDBNull(Row(Column)) Then Return Nothing
        Return Row(Column)
    End Function

    ''' <summary>Builds buses, systems, collections, groups, devices and key objects from the installation tables.</summary>
    Private Sub LoadInstallationCache(ByVal DS As DataSet)
        ' Buses, with their systems, collections and groups, are built before any device, because
        ' each key object below finds its bus and system by searching this tree. Systems are
        ' matched to a bus by ID_BUS, and collections and groups to a system by ID_SYSTEM.
        For Each BusRow In InstallationRows(DS, "RT_BUS")
            Dim Bus As New BTBus
            Bus.ID_RT_Bus = CInt(BusRow("ID_BUS"))
            Bus.Type = CInt(RowValue(BusRow, "BUS_TYPE"))
            Bus.Level = CInt(RowValue(BusRow, "LEVEL"))
            Bus.Desc = CStr(RowValue(BusRow, "DESCR"))
            Bus.Progressive = CInt(RowValue(BusRow, "PROGRESSIVE"))
            Bus.Interface_Address = CStr(RowValue(BusRow, "INTERFACE_ADDRESS"))
            Bus.Level_Id = -1
            ' Catalogue rows are matched on both type and level. With no match, Id_Bus and Name
            ' keep their defaults. With several matches the loop keeps overwriting, so the last
            ' matching row wins.
            For Each CatalogueBus In lcDT_EN_BUS.AsEnumerable.Where(Function(r) CInt(r("ID_BUS_TYPE")) = Bus.Type AndAlso CInt(r("LEVEL")) = Bus.Level)
                Bus.Id_Bus = CInt(CatalogueBus("ID_BUS"))
                Bus.Name = CStr(RowValue(CatalogueBus, "DESCR"))
            Next
            ' The filter reads ID_BUS directly, so a DBNull there throws and the whole project
            ' load returns enGenericError.
            For Each SystemRow In InstallationRows(DS, "RT_SYSTEM").Where(Function(r) CInt(r("ID_BUS")) = Bus.ID_RT_Bus)
                Dim Sys As New BTSystem
                Sys.ID_RT_System = CInt(SystemRow("ID_SYSTEM"))
                Sys.Type = CStr(RowValue(SystemRow, "SYSTEM_TYPE"))
                Sys.Desc = CStr(RowValue(SystemRow, "DESCR"))
                Sys.Progressive = CInt(RowValue(SystemRow, "PROGRESSIVE"))
                ' VB string equality treats Nothing as an empty string. A system with no
                ' SYSTEM_TYPE therefore matches catalogue rows whose XML_KEY_SYSTEM is empty or
                ' missing. As with buses, the last matching row wins.
                For Each CatalogueSystem In lcDT_EN_SYSTEM.AsEnumerable.Where(Function(r) CStr(RowValue(r, "XML_KEY_SYSTEM")) = Sys.Type)
                    Sys.ID_System = CInt(CatalogueSystem("ID_SYSTEM"))
                    Sys.Name = CStr(RowValue(CatalogueSystem, "NAME"))
                    Sys.ModObj = CInt(RowValue(CatalogueSystem, "SYS_MODOBJ"))
                Next
                For Each CollectionRow In InstallationRows(DS, "RT_COLLECTION_OBJECTS").Where(Function(r) CInt(r("ID_SYSTEM")) = Sys.ID_RT_System)
                    Dim Collection As New BTCollection
                    Collection.ID_RT_Collection = CInt(CollectionRow("ID_COLLECTION"))
                    Collection.Desc = CStr(RowValue(CollectionRow, "DESCR"))
                    ' Name starts as a copy of the description, and ACTUpdateAux later sets both
                    ' to the same text.
                    Collection.Name = Collection.Desc
                    Collection.Collection_type = CInt(RowValue(CollectionRow, "COLLECTION_TYPE"))
                    Collection.key_conf_collection = CStr(RowValue(CollectionRow, "KEY_CONF_COLLECTION"))
                    Collection.key_value_collection = CStr(RowValue(CollectionRow, "KEY_VALUE_COLLECTION"))
                    Collection.Num_Obj = CInt(RowValue(CollectionRow, "NUM_OBJ"))
                    Sys.AddBTCollections(Collection)
                Next
                For Each GroupRow In InstallationRows(DS, "RT_GROUP").Where(Function(r) CInt(r("ID_SYSTEM")) = Sys.ID_RT_System)
                    Dim Group As New BTGroup
                    Group.ID_RT_Group = CInt(GroupRow("ID_GROUP"))
                    Group.Desc = CStr(RowValue(GroupRow, "DESCR"))
                    Group.Group_Number = CInt(RowValue(GroupRow, "GROUP_NUMBER"))
                    ' A missing or null IS_LIGHT_ZONE becomes False through RowValue.
                    Group.Is_Light_zone = CBool(RowValue(GroupRow, "IS_LIGHT_ZONE"))
                    Group.Color = CStr(RowValue(GroupRow, "COLOR"))
                    Sys.BTGroups.Add(Group)
                Next
                Bus.AddBTSystems(Sys)
            Next
            lcCacheBTInstallation.AddBTBus(Bus)
        Next

        ' Devices are read only after the whole bus tree exists, so the bus and system lookup for
        ' each key object sees every collection.
        For Each DeviceRow In InstallationRows(DS, "RT_DEVICE")
            Dim Device As New BTDevice
            Device.ID_RT_Device = CInt(DeviceRow("ID_RT_DEVICE"))
            Device.ID_Device = CInt(RowValue(DeviceRow, "ID_DEVICE"))
            Device.AID = CStr(RowValue(DeviceRow, "AID"))
            Device.User_Desc = CStr(RowValue(DeviceRow, "USER_DESCR"))
            Device.ID_RT_Apartment = CInt(RowValue(DeviceRow, "ID_APARTMENT"))
            Device.ID_RT_Bus = CInt(RowValue(DeviceRow, "ID_BUS"))
            Device.ID_RT_System = CInt(RowValue(DeviceRow, "ID_SYSTEM"))
            Device.ID_RT_Room = CInt(RowValue(DeviceRow, "ID_ROOM"))
            Device.ID_RT_Box = CInt(RowValue(DeviceRow, "ID_BOX"))
            Device.ModObj = CInt(RowValue(DeviceRow, "MODOBJ"))
            ' CONFIG_MODE is cast to the enum with no range check, and a missing value becomes 0.
            Device.ConfigMode = CType(CInt(RowValue(DeviceRow, "CONFIG_MODE")), CyneVex.ConfigModeEnum)
            Device.Slots = CInt(RowValue(DeviceRow, "SLOTS"))
            ' Catalogue details come from the row with the same ID_DEVICE. With no such row they
            ' stay at their defaults, and the device is still added.
            For Each CatalogueDevice In lcDT_EN_DEVICE.AsEnumerable.Where(Function(r) CInt(r("ID_DEVICE")) = Device.ID_Device)
                Device.Name = CStr(RowValue(CatalogueDevice, "NAME"))
                Device.Code = CStr(RowValue(CatalogueDevice, "CODE"))
                Device.Desc = CStr(RowValue(CatalogueDevice, "DESCR"))
                Device.Brand = CStr(RowValue(CatalogueDevice, "BRAND_NAME"))
                Device.Line = CStr(RowValue(CatalogueDevice, "LINE_NAME"))
                Device.Model = CInt(RowValue(CatalogueDevice, "ID_ITEM"))
            Next
            For Each ConfRow In InstallationRows(DS, "RT_DEVICE_CONF").Where(Function(r) CInt(r("ID_RT_DEVICE")) = Device.ID_RT_Device)
                Dim Conf As New BTConf
                Conf.Name = CStr(RowValue(ConfRow, "ITEM_CONF"))
                Conf.ConfValue = CStr(RowValue(ConfRow, "ITEM_VALUE"))
                Conf.Progressive = CInt(RowValue(ConfRow, "PROGRESSIVE"))
                Device.AddBTConfs(Conf)
            Next
            For Each ObjectRow In InstallationRows(DS, "RT_OBJECT").Where(Function(r) CInt(r("ID_RT_DEVICE")) = Device.ID_RT_Device)
                Dim KO As New KeyObject
                KO.ID_RT_Object = CInt(ObjectRow("ID_RT_OBJECT"))
                KO.ID_RT_Device = Device.ID_RT_Device
                KO.ID_Object = CStr(RowValue(ObjectRow, "KEY_OBJECT"))
                KO.Name = KO.ID_Object
                KO.User_Descr = CStr(RowValue(ObjectRow, "USER_DESCR"))
                KO.ID_RT_Collection = CInt(RowValue(ObjectRow, "ID_COLLECTION"))
                KO.ID_RT_Room = CInt(RowValue(ObjectRow, "ID_ROOM"))
                KO.Slot = CInt(RowValue(ObjectRow, "SLOT"))
                KO.SlotsSize = CInt(RowValue(ObjectRow, "SLOT_SIZE"))
                KO.id_conv_rule = CInt(RowValue(ObjectRow, "ID_CONV_RULE"))
                ' The flag is inverted, so a missing or null DISABLE leaves the key object
                ' enabled.
                KO.Enable = Not CBool(RowValue(ObjectRow, "DISABLE"))
                ' Bus and system come from whichever cached system holds the key object's
                ' collection, not from the device row. If no system holds it, the three IDs keep
                ' their defaults. If several do, the last one visited wins.
                For Each Bus In lcCacheBTInstallation.GetBTBuss
                    For Each Sys In Bus.GetBTSystems.Where(Function(s) s.GetBTCollections.Any(Function(c) c.ID_RT_Collection = KO.ID_RT_Collection))
                        KO.ID_RT_Bus = Bus.ID_RT_Bus
                        KO.ID_RT_System = Sys.ID_RT_System
                        KO.ID_System = Sys.ID_System
                    Next
                Next
                For Each ConfRow In InstallationRows(DS, "RT_OBJECT_CONF").Where(Function(r) CInt(r("ID_RT_OBJECT")) = KO.ID_RT_Object)
                    Dim KConf As New BTKConf
                    KConf.Name = CStr(RowValue(ConfRow, "KEY_CONF"))
                    KConf.ConfValue = CStr(RowValue(ConfRow, "KEY_VALUE"))
                    KConf.Progressive = CInt(RowValue(ConfRow, "PROGRESSIVE"))
                    KConf.Visible = CBool(RowValue(ConfRow, "VISIBLE"))
                    KConf.Hidden = CBool(RowValue(ConfRow, "HIDDEN"))
                    KConf.ConfigType = CType(CInt(RowValue(ConfRow, "CONF_TYPE")), CyneVex.ConfigTypeEnum)
                    KO.AddBTKConfs(KConf)
                Next
                Device.AddKeyObjects(KO)
            Next
            ' ACTLoadProject creates lcCacheBtDevice anew just before calling this method, so
            ' devices from an earlier project are not mixed in.
            lcCacheBtDevice.Add(Device)
        Next
    End Sub

    ''' <summary>
    ''' The database is updated first, and the cache only after that succeeds, so a failed update
    ''' leaves the cache as it was. A group must match on both bus and group ID. When none matches,
    ''' the cache is unchanged but enNoError is still returned.
    ''' </summary>
    Private Function ACTUpdateGroup(ByVal ID_RT_Group As Integer, ByVal ID_RT_Bus As Integer, ByVal User_Descr As String, ByVal Is_Light_zone As Nullable(Of Boolean)) As enUpdateGroup
        Ins2Log("UpdateGroup", "========= Start procedure =========")
        Try
            If Not lcLibInit Then Return enUpdateGroup.enLibNotInit
            If lcCacheBTInstallation Is Nothing Then Return enUpdateGroup.enProjectNotinitialise
            If lcSqlConnector.UpdateGroup(ID_RT_Group, ID_RT_Bus, User_Descr, Is_Light_zone) <> SqlConnector.enResultUpdateGroup.enNoError Then
                Return enUpdateGroup.enErrorDuringUpdate
            End If
            For Each Group In From Bus In lcCacheBTInstallation.GetBTBuss Where Bus.ID_RT_Bus = ID_RT_Bus
                              From Sys In Bus.GetBTSystems From G In Sys.GetBTGroups Where G.ID_RT_Group = ID_RT_Group Select G
                ' An empty or Nothing description keeps the cached one, because VB compares
                ' Nothing as equal to an empty string.
                If User_Descr <> "" Then Group.Desc = User_Descr
                If Is_Light_zone.HasValue Then Group.Is_Light_zone = Is_Light_zone.Value
            Next
            Return enUpdateGroup.enNoError
        Catch ex As Exception
            Ins2Log("UpdateGroup", ex.ToString)
            Return enUpdateGroup.enGenericError
        End Try
    End Function

    ''' <summary>The description of a box type, or Nothing when the type is not in RT_BOX_TYPE.</summary>
    Private Function BoxTypeDescr(ByVal BoxType As Integer) As String
        For Each Row In lcDT_RT_BOX_TYPE.AsEnumerable.Where(Function(r) CInt(r("ID_BOX_TYPE")) = BoxType)
            ' A DBNull description becomes an empty string, which callers can tell apart from the
            ' Nothing returned for an unknown type. Only the first matching row is used.
            Return If(IsDBNull(Row("BOX_TYPE_DESCR")), "", CStr(Row("BOX_TYPE_DESCR")))
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Without a BoxType the box is stored with type 0 and an empty type description, and an
    ''' unknown BoxType is refused before any insert. SetNewBox returns the new ID through the ByRef
    ''' ID_RT_BOX, and the cache entry uses that ID.
    ''' </summary>
    Private Function ACTNewBox(ByVal User_Descr As String, ByVal BoxType As Nullable(Of Integer), ByVal ID_RT_ROOM As Nullable(Of Integer), ByRef ID_RT_BOX As Integer) As enNewBox
        Ins2Log("NewBox", "========= Start procedure =========")
        Try
            If Not lcLibInit Then Return enNewBox.enLibNotInit
            If lcCacheBTInstallation Is Nothing Then Return enNewBox.enProjectNotinitialise
            Dim TypeDescr As String = ""
            If BoxType.HasValue Then
                TypeDescr = BoxTypeDescr(BoxType.Value)
                If TypeDescr Is Nothing Then Return enNewBox.enNodata
            End If
            ' Example: with ID_RT_ROOM passed as Nothing, the box goes into lcDefaultID_RT_ROOM,
            ' and the cache entry records that same room.
            Dim Room As Integer = If(ID_RT_ROOM.HasValue, ID_RT_ROOM.Value, lcDefaultID_RT_ROOM)
            ' The insert runs before the cache is touched, so a failed insert adds nothing to
            ' GetBTBoxes.
            If Not lcSqlConnector.SetNewBox(BoxType.GetValueOrDefault, TypeDescr, User_Descr, Room, ID_RT_BOX) Then Return enNewBox.enErrorDuringInsert
            Dim NewBox As New Box
            NewBox.ID_RT_BOX = ID_RT_BOX
            NewBox.ID_RT_ROOM = Room
            NewBox.Type = BoxType.GetValueOrDefault
            NewBox.Name = TypeDescr
            NewBox.Desc = User_Descr
            lcCacheBTInstallation.GetBTBoxes.Add(NewBox)
            Return enNewBox.enNoError
        Catch ex As Exception
            Ins2Log("NewBox", ex.ToString)
            Return enNewBox.enGenericError
        End Try
    End Function

    Private Function ACTUpdateBox(ByVal ID_RT_BOX As Integer, ByVal User_Descr As String, ByVal BoxType As Nullable(Of Integer), ByVal ID_RT_ROOM As Nullable(Of Integer)) As enUpdateBox
        Ins2Log("UpdateBox", "========= Start procedure =========")
        Try
            If Not lcLibInit Then Return enUpdateBox.enLibNotInit
            If lcCacheBTInstallation Is Nothing Then Return enUpdateBox.enProjectNotinitialise
            ' The box must already be cached, so an unknown ID returns enNodata without reaching
            ' the database. Every cached entry with this ID is updated below.
            Dim Boxes = lcCacheBTInstallation.GetBTBoxes.Where(Function(b) b.ID_RT_BOX = ID_RT_BOX).ToList
            If Boxes.Count = 0 Then Return enUpdateBox.enNodata
            ' Stays Nothing when no BoxType is given, and UpdateBox then receives it together with
            ' the null BoxType.
            Dim TypeDescr As String = Nothing
            If BoxType.HasValue Then
                TypeDescr = BoxTypeDescr(BoxType.Value)
                If TypeDescr Is Nothing Then Return enUpdateBox.enNodata
            End If
            If Not lcSqlConnector.UpdateBox(ID_RT_BOX, BoxType, TypeDescr, User_Descr, ID_RT_ROOM) Then Return enUpdateBox.enErrorDuringUpdate
            For Each B In Boxes
                ' Unlike the group update, the description is always replaced, even by an empty
                ' string or Nothing.
                B.Desc = User_Descr
                ' In a single-line If, both colon-separated statements are conditional, so Name
                ' changes only together with Type.
                If BoxType.HasValue Then B.Type = BoxType.Value : B.Name = TypeDescr
                If ID_RT_ROOM.HasValue Then B.ID_RT_ROOM = ID_RT_ROOM.Value
            Next
            Return enUpdateBox.enNoError
        Catch ex As Exception
            Ins2Log("UpdateBox", ex.ToString)
            Return enUpdateBox.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' The collection is looked up across all buses and systems of the cache, and every match gets
    ''' the new text as both Desc and Name. ID_AUX_SUB_TYPE is passed only to the database and is
    ''' not written to the cache here.
    ''' </summary>
    Private Function ACTUpdateAux(ByVal ID_RT_COLLECTION As Integer, ByVal User_Descr As String, ByVal ID_AUX_SUB_TYPE As Nullable(Of Integer)) As enUpdateAux
        Ins2Log("UpdateAux", "========= Start procedure =========")
        Try
            If Not lcLibInit Then Return enUpdateAux.enLibNotInit
            If lcCacheBTInstallation Is Nothing Then Return enUpdateAux.enProjectNotinitialise
            Dim Collections = (From Bus In lcCacheBTInstallation.GetBTBuss From Sys In Bus.GetBTSystems
                               From C In Sys.GetBTCollections Where C.ID_RT_Collection = ID_RT_COLLECTION Select C).ToList
            If Collections.Count = 0 Then Return enUpdateAux.enNodata
            ' The database update runs only after the collection is found in the cache, and the
            ' cache changes only once that update succeeds.
            If Not lcSqlConnector.UpdateAux(ID_RT_COLLECTION, User_Descr, ID_AUX_SUB_TYPE) Then Return enUpdateAux.enErrorDuringUpdate
            For Each C In Collections
                C.Desc = User_Descr
                C.Name = User_Descr
            Next
            Return enUpdateAux.enNoError
        Catch ex As Exception
            Ins2Log("UpdateAux", ex.ToString)
            Return enUpdateAux.enGenericError
        End Try
    End Function

End Class
