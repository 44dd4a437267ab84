' Turns DataSets returned by lcSqlConnector into CyneVex catalogue objects: key objects with their
' configurators and values, buses, systems, devices and device pictures. It also checks bus/system
' pairs against a cached table and records a new bus in both the database and
' lcCacheBTInstallation. Each function logs through Ins2Log, catches every exception, reports
' success only as a Boolean and hands results back through ByRef parameters. Several joins read
' class-level tables (lcDT_EN_BUS, lcDT_EN_SYSTEM, lcDT_AS_HIDDEN_KCONF, lcDT_AS_BUS_SYSTEM), so
' these must be filled first; otherwise the query throws and the call returns False.
Imports CalraVia.Magrathea.SQLConnector
Imports CyneVex

Partial Public Class ConnectorInterface


#Region "Private Members"


#End Region


#Region "Action Functions Block"

    ''' <summary>
    ''' Builds one CatalogueKeyObject from the tables of a single connector call: header fields from
    ''' CATALOGUEKEYOBJECT, configurators with their ordered values from KOCONF and BTCONFVALUES,
    ''' and special functions from AS_OBJECT_FUNCTION. KeyObjectData is replaced only on an OK
    ''' result, so on NO_DATA_RESPONSE or a provider error the caller's object is left as it was and
    ''' False is returned.
    ''' </summary>
    Private Function ActionRetriveCatalogKeyObject(ByVal DictionaryIn As Dictionary(Of String, String), ByRef KeyObjectData As CyneVex.CatalogueKeyObject) As Boolean
        Try
            Ins2Log("ActionRetriveCatalogKeyObject", "Start")
            Dim Lc_DS As DataSet = Nothing
            Dim result As SqlConnector.enGetCatalogueKeyObjectGeneralData = lcSqlConnector.GetCatalogueKeyObjectGeneralData(DictionaryIn, Lc_DS)
            Select Case result
                Case SqlConnector.enGetCatalogueKeyObjectGeneralData.OK
                    ' A fresh object is created before the tables are read, so nothing from an
                    ' earlier call leaks in.
                    KeyObjectData = New CatalogueKeyObject
                    Dim dt_CalraVia_Object_Keyconf As DataTable = Nothing
                    Try
                        ' KOCONF is taken before the loop because the hidden-link join below needs
                        ' the configurator IDs whatever the order of the tables in the DataSet.
                        dt_CalraVia_Object_Keyconf = Lc_DS.Tables("KOCONF")
                    Catch ex As Exception
                    End Try
                    ' Tables are matched by name, so any table not named in the Select Case is
                    ' ignored.
                    For Each Lc_DT As DataTable In Lc_DS.Tables
                        Select Case Lc_DT.TableName
                            Case "CATALOGUEKEYOBJECT"
                                ' Only the first row supplies the header; any extra rows are
                                ' ignored, and an empty table leaves the object with default
                                ' values.
                                If Lc_DT.Rows.Count > 0 Then
                                    If Not IsDBNull(Lc_DT.Rows(0).Item("descr")) Then
                                        CType(KeyObjectData, CyneVex.ABaseKeyObject).Desc = Lc_DT.Rows(0).Item("descr")
                                    End If
                                    If Not IsDBNull(Lc_DT.Rows(0).Item("key_object")) Then
                                        ' key_object fills both Name and ID_Object, so the two
                                        ' always carry the same value when the column is present.
                                        CType(KeyObjectData, CyneVex.ABaseKeyObject).Name = Lc_DT.Rows(0).Item("key_object")
                                        CType(KeyObjectData, CyneVex.DefaultKeyObject).ID_Object = Lc_DT.Rows(0).Item("key_object")
                                    End If
                                    If Not IsDBNull(Lc_DT.Rows(0).Item("slots")) Then
                                        CType(KeyObjectData, CyneVex.DefaultKeyObject).SlotsSize = Lc_DT.Rows(0).Item("slots")
                                    End If
                                    If Not IsDBNull(Lc_DT.Rows(0).Item("id_family")) Then
                                        KeyObjectData.KeyObject_Family = Lc_DT.Rows(0).Item("id_family")
                                    End If
                                    If Not IsDBNull(Lc_DT.Rows(0).Item("is_interface")) Then
                                        KeyObjectData.Is_Interface = Lc_DT.Rows(0).Item("is_interface")
                                    End If
                                End If
                            Case "KOCONF"
                                If Lc_DT.Rows.Count > 0 Then
                                    Dim Lc_DR As DataRow

                                    ' Each KOCONF row becomes one BTKConf, and it is added to the
                                    ' key object even when it has no values.
                                    For Each Lc_DR In Lc_DT.Rows
                                        Dim BTKConf_Obj As New BTKConf

                                        If Not IsDBNull(Lc_DR.Item("conf_type")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).ConfigType = Lc_DR.Item("conf_type")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("data_type")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).DataType = Lc_DR.Item("data_type")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("Default_value")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).DefaultValue = Lc_DR.Item("Default_value")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("Descr")) Then
                                            CType(BTKConf_Obj, CyneVex.ABaseConfigurator).Desc = Lc_DR.Item("Descr")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("hidden")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).Hidden = Lc_DR.Item("hidden")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("idx")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).Index = Lc_DR.Item("idx")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("max_value")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).MaxValue = Lc_DR.Item("max_value")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("min_value")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).MinValue = Lc_DR.Item("min_value")
                                        End If
                                        ' DataRow column lookup falls back to a case-insensitive
                                        ' match, so "Key_conf" here and "key_conf" in the values
                                        ' query refer to the same column.
                                        If Not IsDBNull(Lc_DR.Item("Key_conf")) Then
                                            CType(BTKConf_Obj, CyneVex.ABaseConfigurator).Name = Lc_DR.Item("Key_conf")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("padding")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).Padding = Lc_DR.Item("padding")
                                        End If
                                        If Not IsDBNull(Lc_DR.Item("progressive")) Then
                                            CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).Progressive = Lc_DR.Item("progressive")
                                        End If

                                        Dim _Dt_CALRAVIA_KCONF_VALUES As DataTable = Nothing

                                        ' BTCONFVALUES is looked up again for every configurator
                                        ' row; if it is missing, the configurator is added with no
                                        ' values.
                                        _Dt_CALRAVIA_KCONF_VALUES = Lc_DS.Tables.Item("BTCONFVALUES")

                                        If _Dt_CALRAVIA_KCONF_VALUES IsNot Nothing Then
                                            Dim _BtValues_DatarRow As EnumerableRowCollection(Of DataRow) = Nothing

                                            ' Values belong to a conf through its key_conf name and are listed in ascending
                                            ' range progressive. The query runs lazily in the For Each below.
                                            _BtValues_DatarRow = (From Row In _Dt_CALRAVIA_KCONF_VALUES
                                                               Where Row.Field(Of String)("key_conf") = Lc_DR.Item("key_conf")
                                                               Order By Row.Field(Of Integer)("Progressive")).Select(Function(row) row)

                                            ' One BTConfValue is built for each matching value
                                            ' row, in the order set by the query above.
                                            Dim BTCOnfvalues_obj As BTConfValue = Nothing
                                            For Each LcDr_BTvalue As DataRow In _BtValues_DatarRow
                                                BTCOnfvalues_obj = New BTConfValue
                                                If Not IsDBNull(LcDr_BTvalue.Item("descr")) Then
                                                    BTCOnfvalues_obj.Desc = LcDr_BTvalue.Item("descr")
                                                End If
                                                If Not IsDBNull(LcDr_BTvalue.Item("name")) Then
                                                    BTCOnfvalues_obj.Name = LcDr_BTvalue.Item("name")
                                                End If
                                                If Not IsDBNull(LcDr_BTvalue.Item("descr_ext")) Then
                                                    BTCOnfvalues_obj.Desc_Ext = LcDr_BTvalue.Item("descr_ext")
                                                End If
                                                ' VALUE and DEFAULT are copied without a DBNull
                                                ' check, unlike the optional text columns around
                                                ' them.
                                                BTCOnfvalues_obj.ConfValue = LcDr_BTvalue.Item("VALUE")
                                                BTCOnfvalues_obj.Confdefault = LcDr_BTvalue.Item("DEFAULT")
                                                ' HIDDEN_LINK names a group in lcDT_AS_HIDDEN_KCONF
                                                ' whose member configurators are hidden by this
                                                ' value.
                                                If Not IsDBNull(LcDr_BTvalue.Item("HIDDEN_LINK")) Then
                                                    Dim Hidden_Link_ID As Integer = LcDr_BTvalue.Item("HIDDEN_LINK")

                                                    ' Maps a link id to configurator names. For example,
                                                    ' with HIDDEN_LINK 7 and hidden rows (id_link 7,
                                                    ' key_conf 12) and (id_link 7, key_conf 15), the
                                                    ' KOCONF rows with ID 12 and 15 are selected, and
                                                    ' their Key_conf names are added as two hidden
                                                    ' links.
                                                    Dim Hidden_Row = From Row1 In lcDT_AS_HIDDEN_KCONF Join Row2 In dt_CalraVia_Object_Keyconf On Row1.Field(Of Integer)("key_conf") Equals Row2.Field(Of Integer)("ID")
                                                                      Where Row1.Field(Of Integer)("id_link") = Hidden_Link_ID
                                                                      Select Row2

                                                    ' Count runs the join once and the For Each runs it
                                                    ' again; with no match, the value carries no hidden
                                                    ' links.
                                                    If Hidden_Row.Count > 0 Then

                                                        For Each Lc_Dr_Hidden As DataRow In Hidden_Row
                                                            Dim _bt_hidden_konf As String = Lc_Dr_Hidden.Item("Key_conf")

                                                            BTCOnfvalues_obj.AddHiddenLinks(_bt_hidden_konf)

                                                        Next

                                                    End If

                                                End If
                                                ' The value is attached only after its hidden links
                                                ' are set, so the configurator receives it complete.
                                                CType(BTKConf_Obj, CyneVex.CatalogueBTKConf).AddBTKConfValues(BTCOnfvalues_obj)
                                            Next
                                        End If
                                        KeyObjectData.AddBTKConfs(BTKConf_Obj)
                                    Next
                                End If
                            ' Each non-null id_function adds one special function, and repeated
                            ' ids are passed on as they come.
                            Case "AS_OBJECT_FUNCTION"
                                If Lc_DT.Rows.Count > 0 Then
                                    For Each Lc_DR As DataRow In Lc_DT.Rows
                                        If Not IsDBNull(Lc_DR.Item("id_function")) Then
                                            KeyObjectData.AddSpecialFunction(Lc_DR.Item("id_function"))
                                        End If
                                    Next
                                End If
                        End Select
                    Next
                    Ins2Log("ActionRetriveCatalogKeyObject", "Procedure Ok")
                    Return True
                ' NO_DATA_RESPONSE and other provider results both return False, and only the log
                ' text tells them apart.
                Case SqlConnector.enGetCatalogueKeyObjectGeneralData.NO_DATA_RESPONSE
                    Ins2Log("ActionRetriveCatalogKeyObject", "No data")
                    Return False
                Case Else
                    Ins2Log("ActionRetriveCatalogKeyObject", "Sql Provider Error")
                    Return False
            End Select
        Catch ex As Exception
            Ins2Log("ActionRetriveCatalogKeyObject", ex.ToString)
            Return False
        End Try
    End Function

#Region "Hardware Actions"
    ''' <summary>
    ''' Returns the catalogue bus definitions for the buses the connector lists. Fields come from
    ''' the lcDT_EN_BUS rows, not from LIST_BUS, which supplies only the ids to match.
    ''' </summary>
    Private Function ACTGetBusses(ByVal myDictionary As Dictionary(Of String, String), ByRef Buses As List(Of CyneVex.CatalogueBTBus)) As Boolean

        Try
            Ins2Log("ACTGetBusses", "Start")
            Dim CL_DS As DataSet = Nothing
            Dim result As SqlConnector.enGetCatalogueListBus = lcSqlConnector.GetCatalogueListBus(myDictionary, CL_DS)

            Select Case result

                Case SqlConnector.enGetCatalogueListBus.OK
                    ' If LIST_BUS is absent from the DataSet, this is Nothing and the join throws,
                    ' so the call returns False.
                    Dim ListBus_DT As DataTable = CL_DS.Tables("LIST_BUS")
                    Dim Lc_Dr As DataRow
                    Dim Bus As CyneVex.CatalogueBTBus

                    ' Each bus id of LIST_BUS is joined to its catalogue row of lcDT_EN_BUS, which holds
                    ' the columns read below.
                    Dim Lc_Dr_Join = (From Row1 In lcDT_EN_BUS Join Row2 In ListBus_DT On Row1.Field(Of Integer)("id_bus") Equals Row2.Field(Of Integer)("id_bus")
                                      Select Row1)


                    ' Buses is replaced only on the OK path; on any other result the caller's list
                    ' is untouched.
                    Buses = New List(Of CyneVex.CatalogueBTBus)
                    ' Distinct drops the same catalogue row returned twice.
                    For Each Lc_Dr In Lc_Dr_Join.Distinct
                        ' A new object for each row keeps the entries in the list independent of
                        ' one another.
                        Bus = New CyneVex.CatalogueBTBus

                        If Not IsDBNull(Lc_Dr.Item("desc_bus_type")) Then
                            CType(Bus, CyneVex.ABaseBus).Desc = Lc_Dr.Item("desc_bus_type")
                        End If

                        If Not IsDBNull(Lc_Dr.Item("Level")) Then
                            CType(Bus, CyneVex.ABaseBus).Level = Lc_Dr.Item("Level")
                        End If

                        If Not IsDBNull(Lc_Dr.Item("descr")) Then
                            CType(Bus, CyneVex.ABaseBus).Name = Lc_Dr.Item("descr")
                        End If
                        If Not IsDBNull(Lc_Dr.Item("id_bus_type")) Then
                            Bus.Type = Lc_Dr.Item("id_bus_type")
                        End If
                        ' Id_Bus is read back from the catalogue row, and the join makes it equal
                        ' to the listed id.
                        If Not IsDBNull(Lc_Dr.Item("Id_Bus")) Then
                            Bus.Id_Bus = Lc_Dr.Item("Id_Bus")
                        End If

                        Buses.Add(Bus)
                    Next

                    Ins2Log("ACTGetBusses", "Procedure Ok")
                    Return True

                ' Every result other than OK, provider errors included, is logged as "No data".
                Case Else
                    Ins2Log("ACTGetBusses", "No data")
                    Return False
            End Select

        Catch ex As Exception
            Ins2Log("ACTGetBusses", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the catalogue systems whose ID_SYSTEM appears in the connector's LIST_SYSTEM table,
    ''' built from the matching lcDT_EN_SYSTEM rows.
    ''' </summary>
    Private Function ACTGetSystem(ByVal myDictionary As Dictionary(Of String, String), ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As Boolean

        Try
            Ins2Log("ACTGetSystem", "Start")
            Dim CL_DS As DataSet = Nothing
            Dim result As SqlConnector.enGetCatalogueListBus = lcSqlConnector.GetCatalogueListSystem(myDictionary, CL_DS)

            Select Case result

                ' The OK value is compared through the same enum type as the declared result
                ' variable.
                Case SqlConnector.enGetCatalogueListBus.OK
                    Dim ListSystem_DT As DataTable = CL_DS.Tables("LIST_SYSTEM")
                    Dim Lc_Dr As DataRow
                    Dim System As CyneVex.CatalogueBTSystem

                    ' There is no Distinct here, so each lcDT_EN_SYSTEM row sharing an ID_SYSTEM
                    ' adds another copy of the matching system. A DBNull in ID_SYSTEM
                    ' makes Field(Of Integer) throw, and the whole call returns False.
                    Dim Lc_Dr_Join = (From Row1 In lcDT_EN_SYSTEM Join Row2 In ListSystem_DT On Row1.Field(Of Integer)("ID_SYSTEM") Equals Row2.Field(Of Integer)("id_system")
                                      Select Row1)

                    ' Systems is replaced only when the connector reports OK.
                    Systems = New List(Of CyneVex.CatalogueBTSystem)
                    For Each Lc_Dr In Lc_Dr_Join
                        System = New CyneVex.CatalogueBTSystem

                        If Not IsDBNull(Lc_Dr.Item("ID_SYSTEM")) Then
                            System.ID_System = Lc_Dr.Item("ID_SYSTEM")
                        End If

                        If Not IsDBNull(Lc_Dr.Item("Name")) Then
                            CType(System, CyneVex.ABaseSystem).Name = Lc_Dr.Item("Name")
                        End If

                        If Not IsDBNull(Lc_Dr.Item("DESCR")) Then
                            CType(System, CyneVex.ABaseSystem).Desc = Lc_Dr.Item("DESCR")
                        End If
                        ' XML_KEY_SYSTEM becomes the system Type, and SYS_MODOBJ becomes ModObj.
                        If Not IsDBNull(Lc_Dr.Item("XML_KEY_SYSTEM")) Then
                            System.Type = Lc_Dr.Item("XML_KEY_SYSTEM")
                        End If
                        If Not IsDBNull(Lc_Dr.Item("SYS_MODOBJ")) Then
                            System.ModObj = Lc_Dr.Item("SYS_MODOBJ")
                        End If

                        Systems.Add(System)
                    Next

                    Ins2Log("ACTGetSystem", "Procedure Ok")
                    Return True

                Case Else
                    Ins2Log("ACTGetSystem", "No data")
                    Return False
            End Select

        Catch ex As Exception
            Ins2Log("ACTGetSystem", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves device rows from the dictionary with GetID_Device, then builds device objects from
    ''' static data through GetCatalogueDeviceListFromStaticData. Both helpers report success as -1.
    ''' </summary>
    Private Function ACTGetDeviceData(ByVal myDictionary As Dictionary(Of String, String), ByRef Devices As List(Of CyneVex.CatalogueBTDevice)) As Boolean
        Try
            Dim AppoDevices As List(Of CyneVex.CatalogueBTDevice) = Nothing
           
            Dim Lc_Dictionary_Device As List(Of DataRow) = Nothing
           
            Ins2Log("ACTGetDeviceData", "Start")
            ' The False argument is passed unchanged to both helpers.
            Dim result As Integer = GetID_Device(myDictionary, Lc_Dictionary_Device, False)

            Select Case result

                Case -1
                    ' Devices is set to an empty list first, so a successful lookup always hands
                    ' back a list, even an empty one.
                    Devices = New List(Of CyneVex.CatalogueBTDevice)

                    ' The second step's result does not change the return value: once the first
                    ' step returns -1, the function returns True.
                    result = GetCatalogueDeviceListFromStaticData(Lc_Dictionary_Device, AppoDevices, False)
                    Select Case result
                        Case -1
                            ' A populated list replaces the empty one; an empty AppoDevices leaves
                            ' Devices as the empty list created above.
                            If AppoDevices.Count > 0 Then
                                Devices = AppoDevices
                            End If
                            
                    End Select

                    Ins2Log("ACTGetDeviceData", "Procedure Ok")
                    Return True

                ' Any result other than -1 from GetID_Device leaves Devices as the caller passed
                ' it and returns False.
                Case Else
                    Ins2Log("ACTGetDeviceData", "No data")
                    Return False
            End Select

        Catch ex As Exception
            Ins2Log("ACTGetDeviceData", ex.ToString)
            Return False
        End Try

    End Function

#End Region

#Region "Retrive Device Information"

    ''' <summary>
    ''' Collects the picture file of a catalogue device from the DEVICECATALOGUEPIC table returned
    ''' by the connector.
    ''' </summary>
    Private Function ActionRetrivePictureDevice(ByVal DictionaryIn As Dictionary(Of String, String), ByRef Pictures As List(Of String)) As Boolean
        Try
            Ins2Log("ActionRetrivePictureDevice", "Start")
            Dim Lc_DS As DataSet = Nothing
            Dim result As SqlConnector.enResultGetDeviceCataloguePic = lcSqlConnector.GetDeviceCataloguePic(DictionaryIn, Lc_DS)
            Select Case result
                Case SqlConnector.enResultGetDeviceCataloguePic.OK
                    ' Pictures is created before the tables are checked, so on the empty-table
                    ' path below the caller gets an empty list along with False.
                    Pictures = New List(Of String)
                    For Each Lc_DT As DataTable In Lc_DS.Tables
                        Select Case Lc_DT.TableName
                            Case "DEVICECATALOGUEPIC"
                                If Lc_DT.Rows.Count > 0 Then
                                    ' Only the first row is read, so the list holds at most one
                                    ' file name, and a DBNull file name yields an empty list with
                                    ' True.
                                    If Not IsDBNull(Lc_DT.Rows(0).Item("picture_file")) Then
                                        Pictures.Add(Lc_DT.Rows(0).Item("picture_file").ToString)
                                    End If
                                Else
                                    ' An OK result with an empty picture table is treated the same
                                    ' as no data.
                                    Ins2Log("ActionRetrivePictureDevice", "No data")
                                    Return False

                                End If
                        End Select
                    Next
                    ' If the DataSet has no DEVICECATALOGUEPIC table, the loop adds nothing and
                    ' the call still returns True.
                    Ins2Log("ActionRetrivePictureDevice", "Procedure Ok")
                    Return True
                Case SqlConnector.enResultGetDeviceCataloguePic.NO_DATA_RESPONSE
                    Ins2Log("ActionRetrivePictureDevice", "No data")
                    Return False
                Case Else
                    Ins2Log("ActionRetrivePictureDevice", "Sql Provider Error")
                    Return False
            End Select
        Catch ex As Exception
            Ins2Log("ActionRetrivePictureDevice", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks whether lcDT_AS_BUS_SYSTEM holds a row that pairs ID_BUS with ID_System, using only
    ''' the cached table and no database call.
    ''' </summary>
    Private Function ValidateSystembyBus(ByVal ID_BUS As Integer, ByVal ID_System As Integer) As Boolean
        Try
            Ins2Log("ValidateSystembyBus", "========= Start procedure =========")
            ' id_system is read as Integer?, so a DBNull there gives Nothing instead of throwing
            ' and that row does not match; a DBNull id_bus still throws and ends in False.
            Dim BusSystem_RowCollection = From Row1 In lcDT_AS_BUS_SYSTEM
                                          Where Row1.Field(Of Integer)("id_bus") = ID_BUS And
                                               Row1.Field(Of Integer?)("id_system") = ID_System Select Row1

            ' Count walks all rows, but any single match is enough to return True.
            If BusSystem_RowCollection.Count > 0 Then
                Ins2Log("ValidateSystembyBus", "Procedure Ok")
                Return True
            End If

            ' No match returns False without the "Procedure Ok" log line.
            Return False
        Catch ex As Exception
            Ins2Log("ValidateSystembyBus", ex.ToString)
            Return False
        End Try
        
    End Function

    ''' <summary>
    ''' Creates a runtime bus through SetNewBus and, on OK, mirrors it into lcCacheBTInstallation so
    ''' the cache and the database agree.
    ''' </summary>
    Private Function ACTSetNewBus(ByVal ID_BUS As Integer, ByVal BusType As Integer, ByVal Level As Integer, ByVal User_Descr As String, ByRef ID_RT_BUS As Integer, ByVal NAME As String) As Boolean
        ' Progressive starts at 0 and is passed into SetNewBus; its value after the call is stored
        ' on the cached bus.
        Dim Progressive As Integer

        Ins2Log("ACTSetNewBus", "========= Start procedure =========")

        Try
            ' The connector call receives the class-level lcID_APARTMENT, BusType, Level and
            ' User_Descr, while ID_BUS and NAME are used only for the cached object.
            Dim result As SqlConnector.enResultSetNewBus = lcSqlConnector.SetNewBus(lcID_APARTMENT, BusType, Level, User_Descr, ID_RT_BUS, Progressive)

            Select Case result

                Case SqlConnector.enResultSetNewBus.OK

                    ' The cached bus uses the same descriptive fields as the catalogue buses
                    ' above, plus ID_RT_Bus and Progressive from the insert.
                    Dim BusRT_Obj As New CyneVex.BTBus
                    CType(BusRT_Obj, ABaseBus).Desc = User_Descr
                    BusRT_Obj.ID_RT_Bus = ID_RT_BUS
                    CType(BusRT_Obj, CatalogueBTBus).Id_Bus = ID_BUS
                    CType(BusRT_Obj, ABaseBus).Level = Level
                    ' Level_Id is fixed at -1 for every bus added this way.
                    CType(BusRT_Obj, CatalogueBTBus).Level_Id = -1
                    CType(BusRT_Obj, ABaseBus).Name = NAME
                    CType(BusRT_Obj, CatalogueBTBus).Type = BusType
                    BusRT_Obj.Progressive = Progressive
                    ' The bus is cached only after the database reports OK, so a failed insert
                    ' leaves the cache unchanged.
                    lcCacheBTInstallation.AddBTBus(BusRT_Obj)
                    Ins2Log("ACTSetNewBus", "Procedure Ok")
                    Return True

                ' A non-OK result returns False without a log line and without touching the cache.
                Case Else
                    Return False

            End Select

        Catch ex As Exception
            Ins2Log("ACTSetNewBus", ex.ToString)
            Return False
        End Try
    End Function

#End Region
  
#End Region


End Class
