' Reads device, picture and key-object data from a SQLite catalogue through the shared connection
' lcSQLiteConnectionCatalogue and hands it back as named DataTables inside a DataSet passed by
' reference. Each public function scans a string dictionary for its filter keys, builds a SELECT,
' runs it through one SQLiteDataAdapter/SQLiteCommand pair that is reused for every later query in
' the same call, and maps the outcome to a result enum. Later queries depend on ids taken from
' earlier results: ID_ITEM and ID_DEVICE from the first device row, or a filter id found for a key
' object on a device. Each step is logged through Ins2Log, and any exception is caught, logged and
' turned into the generic-error value.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Data.SQLite
Imports System.Runtime.InteropServices
Public Partial Class SqlConnector

    'Legge dal CataLogo CataLogoBtDevice con il DeviceCode
#Region "CataLogoBtDevice"

#End Region
#Region " Metodi Sub-Function"

    ''' <summary>
    ''' Returns enDictionaryError when neither DEVICECODE nor a positive ID_DEVICE is given,
    ''' enNoData when the device query is empty, and enDbDataError when MODOBJ, CONFIGMODES or
    ''' SYSTEMS come back empty. BTCONF, BTCONFVALUES, KEYOBJECT and VIRGIN_KEYOBJECT are optional:
    ''' they are added only when they have rows, and the call still returns enNoError without them.
    ''' DS_out is replaced only once a filter exists, so on enDictionaryError the caller's DataSet
    ''' is left as it was.
    ''' </summary>
    Public Function GetCatalogueDeviceGeneralData(ByVal myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enResultGetCatalogueDeviceGeneralData
        Try
            Dim Condition As Boolean = False
            Dim RecordCount As Integer
            Dim sSql As String
            Ins2Log("GetCatalogueDeviceGeneralData", "========= Start procedure =========")
            Dim sDeviceCode As String = ""
            Dim iID_Device As Integer = -1
            ' Keys are matched case-insensitively through ToUpper and unknown keys are ignored. If
            ' both "DeviceCode" and "DEVICECODE" are present, the one enumerated last wins.
            For Each pair As KeyValuePair(Of String, String) In myDictionary
                Select Case (pair.Key.ToUpper)
                    Case "DEVICECODE" : sDeviceCode = pair.Value
                    ' Val stops at the first non-numeric character ("12abc" gives 12) and returns
                    ' 0 for text with no number. The Double is then implicitly converted to
                    ' Integer, so "7.5" becomes 8, and 0 or a negative id is later treated as
                    ' absent.
                    Case "ID_DEVICE" : iID_Device = Val(pair.Value)
                End Select
            Next
            ' The inner joins mean a device lacking a brand, line, item, system or any
            ' AS_DEVICE_SYSTEM row yields no rows at all. A device with several AS_DEVICE_SYSTEM
            ' rows yields one row per association, so RecordCount can exceed 1 for a single
            ' device.
            sSql = "SELECT EN_BRAND.brand_name, EN_DEVICE.name, EN_DEVICE.code, EN_DEVICE.id_device, EN_DEVICE.descr, EN_LINE.line_name, EN_ITEM.slots, EN_ITEM.id_item, EN_DEVICE.modobj, EN_SYSTEM.descr AS Descr_System,EN_DEVICE.ID_FAMILY,EN_DEVICE.ID_SYSTEM,EN_DEVICE.Is_Gateway " & _
                   " FROM EN_DEVICE INNER JOIN EN_BRAND ON EN_DEVICE.id_brand = EN_BRAND.id_brand INNER JOIN EN_LINE ON EN_DEVICE.id_brand = EN_LINE.id_brand AND EN_DEVICE.id_line = EN_LINE.id_line INNER JOIN EN_ITEM ON EN_DEVICE.id_item = EN_ITEM.id_item INNER JOIN AS_DEVICE_SYSTEM ON EN_DEVICE.id_device = AS_DEVICE_SYSTEM.id_device INNER JOIN EN_SYSTEM ON EN_DEVICE.id_system = EN_SYSTEM.id_system "
            ' The device code goes in as a parameter, while the id is concatenated as an Integer.
            ' With both keys present, both conditions must hold, e.g. code "X" and id 5 give
            ' "WHERE (EN_DEVICE.code = @DeviceCode) AND (EN_DEVICE.ID_DEVICE = 5)".
            If sDeviceCode <> "" Then
                sSql = sSql & " WHERE (EN_DEVICE.code = @DeviceCode)"
                Condition = True
            End If
            If iID_Device > 0 Then
                sSql = sSql & If(Condition, " AND", " WHERE") & " (EN_DEVICE.ID_DEVICE = " & iID_Device & ")"
                Condition = True
            End If
            ' False only when no usable key was supplied, which is reported as a dictionary error
            ' rather than an empty result.
            If Condition Then
                Ins2Log("GetCatalogueDeviceGeneralData", "CATALOGUEBTDEVICE SQL:" & sSql)
                Dim sqlDataAdapt As New SQLiteDataAdapter
                Dim sqlComm As New SQLiteCommand
                ' A fresh DataSet is created before querying, so on enNoData the caller receives
                ' an empty set, not its old one.
                DS_out = New DataSet

                Dim dtBtCatalogo As New DataTable
                dtBtCatalogo.TableName = "CATALOGUEBTDEVICE"

                sqlComm.CommandText = sSql
                If sDeviceCode <> "" Then
                    sqlComm.Parameters.AddWithValue("@DeviceCode", sDeviceCode)
                End If
                sqlDataAdapt.SelectCommand = sqlComm
                ' The connection is attached once here. Every later query reuses the same command
                ' object, so it stays on this connection.
                sqlDataAdapt.SelectCommand.Connection = lcSQLiteConnectionCatalogue
                RecordCount = sqlDataAdapt.Fill(dtBtCatalogo)
                ' Clears the @DeviceCode parameter before the command is reused for the follow-up
                ' queries, which carry no parameters.
                sqlComm.Parameters.Clear()
                Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                If RecordCount > 0 Then
                    DS_out.Tables.Add(dtBtCatalogo)

                    ' Only the first row supplies the item and device ids for the follow-up
                    ' queries. A DBNull here fails the implicit conversion and lands in the
                    ' generic-error path.
                    Dim iIdItem As Integer = dtBtCatalogo.Rows(0).Item("ID_ITEM")
                    Dim DeviceID As Integer = dtBtCatalogo.Rows(0).Item("ID_DEVICE")

                    Dim dtMODOBJ As New DataTable
                    dtMODOBJ.TableName = "MODOBJ"
                    ' Returns one row per system the device is associated with, including each
                    ' association's own device_modobj.
                    sSql = "SELECT id_device, id_system, device_modobj FROM(AS_DEVICE_SYSTEM) WHERE(ID_DEVICE = " & DeviceID & ")"
                    Ins2Log("GetCatalogueDeviceGeneralData", "MODOBJ SQL:" & sSql)

                    sqlComm.CommandText = sSql
                    sqlDataAdapt.SelectCommand = sqlComm
                    RecordCount = sqlDataAdapt.Fill(dtMODOBJ)
                    ' The next three steps are a chain. Each one runs only when the previous table
                    ' had rows. Tables added before a failing step stay in DS_out even though the
                    ' result is enDbDataError.
                    If RecordCount > 0 Then
                        Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                        DS_out.Tables.Add(dtMODOBJ)

                        Dim dtCONFIGMODES As New DataTable
                        dtCONFIGMODES.TableName = "CONFIGMODES"
                        ' Configuration modes are keyed by item, not device, so devices sharing an
                        ' item share these rows.
                        sSql = "SELECT id_item, config_mode FROM(AS_ITEM_CONFIG_MODE) WHERE(ID_ITEM = " & iIdItem & ")"
                        Ins2Log("GetCatalogueDeviceGeneralData", "CONFIGMODES SQL:" & sSql)

                        sqlComm.CommandText = sSql
                        sqlDataAdapt.SelectCommand = sqlComm
                        RecordCount = sqlDataAdapt.Fill(dtCONFIGMODES)
                        If RecordCount > 0 Then
                            Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                            DS_out.Tables.Add(dtCONFIGMODES)

                            Dim dtSystems As New DataTable
                            dtSystems.TableName = "SYSTEMS"
                            ' Lists every system linked to the device with its description. The
                            ' main query only carried the description of EN_DEVICE.id_system.
                            sSql = "SELECT EN_SYSTEM.id_system, EN_SYSTEM.descr FROM AS_DEVICE_SYSTEM INNER JOIN EN_SYSTEM ON AS_DEVICE_SYSTEM.id_system = EN_SYSTEM.id_system WHERE ID_DEVICE = " & DeviceID
                            Ins2Log("GetCatalogueDeviceGeneralData", "SYSTEMS SQL:" & sSql)

                            sqlComm.CommandText = sSql
                            sqlDataAdapt.SelectCommand = sqlComm
                            RecordCount = sqlDataAdapt.Fill(dtSystems)
                            If RecordCount > 0 Then
                                Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                                DS_out.Tables.Add(dtSystems)

                                Dim dtBtCONF As New DataTable
                                dtBtCONF.TableName = "BTCONF"
                                ' Only visible configuration entries of the item are loaded, in
                                ' progressive order.
                                sSql = "SELECT AS_ITEM_CONF.* FROM(AS_ITEM_CONF) WHERE(ID_ITEM = " & iIdItem & ") AND AS_ITEM_CONF.VISIBLE<> 0 ORDER BY progressive"
                                Ins2Log("GetCatalogueDeviceGeneralData", "BTCONF SQL:" & sSql)

                                sqlComm.CommandText = sSql
                                sqlDataAdapt.SelectCommand = sqlComm
                                RecordCount = sqlDataAdapt.Fill(dtBtCONF)
                                ' Range values are fetched only when the item has at least one
                                ' visible configuration entry. An empty BTCONF skips BTCONFVALUES
                                ' without changing the result.
                                If RecordCount > 0 Then
                                    Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                                    DS_out.Tables.Add(dtBtCONF)

                                    Dim dtBtCONFValue As New DataTable
                                    dtBtCONFValue.TableName = "BTCONFVALUES"
                                    ' Sorting by the entry's progressive and then the range's
                                    ' progressive keeps all values of one entry contiguous and in
                                    ' display order. [default] is bracketed because default is an
                                    ' SQL keyword.
                                    sSql = "SELECT AS_ITEM_CONF.Item_CONF,EN_CONF_RANGE.id_conf, EN_CONF_RANGE.value, EN_CONF_RANGE.descr, EN_CONF_RANGE.descr_ext, EN_CONF_RANGE.[default], EN_CONF_RANGE.has_hidden, EN_CONF_RANGE.hidden_link, EN_CONF_RANGE.progressive,EN_CONF_RANGE.Name" & _
                                           " FROM            AS_ITEM_CONF INNER JOIN EN_CONF_RANGE ON AS_ITEM_CONF.id_conf = EN_CONF_RANGE.id_conf" & _
                                           " WHERE(ID_ITEM = " & iIdItem & ") AND AS_ITEM_CONF.VISIBLE<> 0 ORDER BY AS_ITEM_CONF.progressive, EN_CONF_RANGE.progressive"

                                    Ins2Log("GetCatalogueDeviceGeneralData", "BTCONFVALUES SQL:" & sSql)

                                    sqlComm.CommandText = sSql
                                    sqlDataAdapt.SelectCommand = sqlComm
                                    RecordCount = sqlDataAdapt.Fill(dtBtCONFValue)
                                    If RecordCount > 0 Then
                                        Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                                        DS_out.Tables.Add(dtBtCONFValue)

                                    End If

                                End If

                                ' Key objects are loaded whether or not BTCONF had rows, as long
                                ' as SYSTEMS was non-empty. They are sorted by description.
                                Dim dtKeyObj As New DataTable
                                dtKeyObj.TableName = "KEYOBJECT"
                                sSql = "SELECT AS_OBJECT_ITEM.key_object, EN_KEY_OBJECT.descr, EN_KEY_OBJECT.slots, AS_OBJECT_ITEM.condition, AS_OBJECT_ITEM.fixed_ko, AS_OBJECT_ITEM.first_slot,AS_OBJECT_ITEM.id_conv_rule FROM AS_OBJECT_ITEM INNER JOIN EN_KEY_OBJECT ON AS_OBJECT_ITEM.key_object = EN_KEY_OBJECT.key_object WHERE(AS_OBJECT_ITEM.id_item = " & iIdItem & ") ORDER BY EN_KEY_OBJECT.[descr]"
                                Ins2Log("GetCatalogueDeviceGeneralData", "KEYOBJECT SQL:" & sSql)

                                sqlComm.CommandText = sSql
                                sqlDataAdapt.SelectCommand = sqlComm
                                RecordCount = sqlDataAdapt.Fill(dtKeyObj)
                                If RecordCount > 0 Then
                                    Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                                    DS_out.Tables.Add(dtKeyObj)

                                End If

                                Ins2Log("GetCatalogueDeviceGeneralData", "Procedure Ok")

                                Dim dtVirginObj As New DataTable
                                dtVirginObj.TableName = "VIRGIN_KEYOBJECT"
                                ' Virgin key objects are read per item and, like KEYOBJECT, are
                                ' optional for the result.
                                sSql = "SELECT AS_ITEM_VIRGIN_OBJECT.virgin_key_object FROM AS_ITEM_VIRGIN_OBJECT WHERE AS_ITEM_VIRGIN_OBJECT.id_item = " & iIdItem

                                Ins2Log("GetCatalogueDeviceGeneralData", "VIRGIN_KEYOBJECT SQL:" & sSql)

                                sqlComm.CommandText = sSql
                                sqlDataAdapt.SelectCommand = sqlComm
                                RecordCount = sqlDataAdapt.Fill(dtVirginObj)
                                If RecordCount > 0 Then
                                    Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                                    DS_out.Tables.Add(dtVirginObj)

                                End If

                                Ins2Log("GetCatalogueDeviceGeneralData", "Procedure Ok")

                                ' Success does not guarantee the optional tables exist, so callers
                                ' should test DS_out.Tables for them by name.
                                GetCatalogueDeviceGeneralData = enResultGetCatalogueDeviceGeneralData.enNoError
                            Else
                                GetCatalogueDeviceGeneralData = enResultGetCatalogueDeviceGeneralData.enDbDataError
                            End If
                        Else
                            GetCatalogueDeviceGeneralData = enResultGetCatalogueDeviceGeneralData.enDbDataError
                        End If
                    Else
                        GetCatalogueDeviceGeneralData = enResultGetCatalogueDeviceGeneralData.enDbDataError
                    End If
                Else
                    GetCatalogueDeviceGeneralData = enResultGetCatalogueDeviceGeneralData.enNoData
                End If
            Else
                GetCatalogueDeviceGeneralData = enResultGetCatalogueDeviceGeneralData.enDictionaryError
            End If
        Catch ex As Exception
            Ins2Log("GetCatalogueDeviceGeneralData", ex.ToString)
            GetCatalogueDeviceGeneralData = enResultGetCatalogueDeviceGeneralData.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns the picture file names linked to a device. The result is enNoError with a
    ''' DEVICECATALOGUEPIC table when at least one exists, enNoData when none do, and
    ''' enDictionaryError without a positive ID_DEVICE.
    ''' </summary>
    Public Function GetDeviceCataloguePic(ByVal myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enResultGetDeviceCataloguePic
        Try
            Dim Condition As Boolean = False
            Dim RecordCount As Integer
            Dim sSql As String
            Ins2Log("GetDeviceCataloguePic", "========= Start procedure =========")
            Dim sDeviceCode As String = ""
            Dim iID_Device As Integer = -1
            For Each pair As KeyValuePair(Of String, String) In myDictionary
                Select Case (pair.Key.ToUpper)
                    ' Only ID_DEVICE is read here. Any DEVICECODE entry in the dictionary has no
                    ' effect on this query.
                    Case "ID_DEVICE" : iID_Device = Val(pair.Value)
                End Select
            Next

            sSql = "SELECT EN_PICTURE.picture_file FROM AS_DEVICE_PICTURE INNER JOIN EN_PICTURE ON AS_DEVICE_PICTURE.id_picture = EN_PICTURE.id_picture "

            ' Val turns a missing, zero or non-numeric id into a value that fails this test, so
            ' such input ends in enDictionaryError with DS_out untouched.
            If iID_Device > 0 Then
                sSql = sSql & " WHERE(AS_DEVICE_PICTURE.id_device = " & iID_Device & ")"
                Condition = True
            End If
            If Condition Then
                Ins2Log("GetDeviceCataloguePic", "DEVICECATALOGUEPIC SQL:" & sSql)
                Dim sqlDataAdapt As New SQLiteDataAdapter
                Dim sqlComm As New SQLiteCommand
                DS_out = New DataSet

                Dim dtBtCatalogo As New DataTable
                dtBtCatalogo.TableName = "DEVICECATALOGUEPIC"

                sqlComm.CommandText = sSql
                sqlDataAdapt.SelectCommand = sqlComm
                ' This query needs no parameters, so the command is sent as built and the adapter
                ' opens and closes the connection as needed around Fill.
                sqlDataAdapt.SelectCommand.Connection = lcSQLiteConnectionCatalogue
                RecordCount = sqlDataAdapt.Fill(dtBtCatalogo)
                Ins2Log("GetDeviceCataloguePic", "Recordcount:" & RecordCount)
                ' Each row is one linked picture, so several rows simply mean several pictures.
                If RecordCount > 0 Then
                    DS_out.Tables.Add(dtBtCatalogo)

                    Ins2Log("GetDeviceCataloguePic", "Procedure Ok")
                    GetDeviceCataloguePic = enResultGetDeviceCataloguePic.enNoError
                Else
                    GetDeviceCataloguePic = enResultGetDeviceCataloguePic.enNoData
                End If
            Else
                GetDeviceCataloguePic = enResultGetDeviceCataloguePic.enDictionaryError
            End If
        Catch ex As Exception
            Ins2Log("GetDeviceCataloguePic", ex.ToString)
            GetDeviceCataloguePic = enResultGetDeviceCataloguePic.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Works in two phases. When both KEY_OBJECT and ID_DEVICE are given, it first finds the filter
    ''' id attached to the key object on that device's item; it then loads the key object, its
    ''' visible configuration entries and their range values, pruning both with the filter when one
    ''' exists. Without ID_DEVICE no filter is looked up and everything visible is returned.
    ''' </summary>
    Public Function GetCatalogueKeyObjectGeneralData(ByVal myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enGetCatalogueKeyObjectGeneralData
        Try
            Dim Condition As Boolean = False
            Dim sqlDataAdapt As New SQLiteDataAdapter
            Dim sqlComm As New SQLiteCommand
            Dim RecordCount As Integer
            Dim sSql As String

            Ins2Log("GetCatalogueKeyObjectGeneralData", "========= Start procedure =========")

            Dim iKO As Integer = -1
            Dim idDevice As Integer = -1
            Dim iFilter As Integer = -1

            For Each pair As KeyValuePair(Of String, String) In myDictionary
                Select Case (pair.Key.ToUpper)
                    ' Unlike Val, these assignments convert the string implicitly (Option Strict
                    ' Off). A non-numeric value throws, and the call returns enGenericError.
                    Case "KEY_OBJECT" : iKO = pair.Value
                    Case "ID_DEVICE" : idDevice = pair.Value

                End Select
            Next
            ' The filter lookup needs both ids. If the device's item has no such key object, the
            ' function returns enNoData early and DS_out is not reassigned.
            If (iKO <> -1) And (idDevice <> -1) Then
                Dim dtFilter As New DataTable
                sSql = "SELECT EN_DEVICE.id_device, AS_OBJECT_ITEM.key_object, AS_OBJECT_ITEM.filter FROM AS_OBJECT_ITEM INNER JOIN EN_DEVICE ON AS_OBJECT_ITEM.id_item = EN_DEVICE.id_item WHERE(AS_OBJECT_ITEM.key_object = " & iKO & ") And (EN_DEVICE.id_device = " & idDevice & ")"

                Ins2Log("GetCatalogueKeyObjectGeneralData", "FIND ID_FILTER SQL:" & sSql)

                sqlComm.CommandText = sSql
                sqlDataAdapt.SelectCommand = sqlComm
                sqlDataAdapt.SelectCommand.Connection = lcSQLiteConnectionCatalogue
                RecordCount = sqlDataAdapt.Fill(dtFilter)
                Ins2Log("GetCatalogueKeyObjectGeneralData", "Recordcount:" & RecordCount)
                If RecordCount > 0 Then
                    If dtFilter.Rows.Count > 0 Then
                        ' A NULL filter column leaves iFilter at -1, which selects the unfiltered
                        ' queries below. Only the first matching row is consulted.
                        If (Not IsDBNull(dtFilter.Rows(0).Item("filter"))) Then
                            iFilter = dtFilter.Rows(0).Item("filter")
                        End If

                    End If
                Else
                    GetCatalogueKeyObjectGeneralData = enGetCatalogueKeyObjectGeneralData.enNoData
                    Exit Function
                End If
            End If

            ' The left outer join keeps key objects that have no family; their family_name is
            ' NULL.
            sSql = "SELECT EN_KEY_OBJECT.*, EN_OBJECT_DEVICE_FAMILY.family_name FROM EN_KEY_OBJECT LEFT OUTER JOIN EN_OBJECT_DEVICE_FAMILY ON EN_OBJECT_DEVICE_FAMILY.id_family = EN_KEY_OBJECT.id_family"
            ' Without KEY_OBJECT no WHERE is added and the call ends in enDictionaryError, even if
            ' ID_DEVICE was supplied.
            If iKO <> -1 Then
                sSql = sSql & " WHERE (EN_KEY_OBJECT.KEY_OBJECT = " & iKO & ")"
                Condition = True
            End If
            If Condition Then
                Ins2Log("GetCatalogueKeyObjectGeneralData", "CATALOGUEKEYOBJECT SQL:" & sSql)
                DS_out = New DataSet

                Dim dtBtCatalogo As New DataTable
                dtBtCatalogo.TableName = "CATALOGUEKEYOBJECT"

                sqlComm.CommandText = sSql
                sqlDataAdapt.SelectCommand = sqlComm
                sqlDataAdapt.SelectCommand.Connection = lcSQLiteConnectionCatalogue
                RecordCount = sqlDataAdapt.Fill(dtBtCatalogo)
                Ins2Log("GetCatalogueKeyObjectGeneralData", "Recordcount:" & RecordCount)
                If RecordCount > 0 Then
                    DS_out.Tables.Add(dtBtCatalogo)

                    Dim dtkoconf As New DataTable
                    dtkoconf.TableName = "KOCONF"

                    ' AND binds tighter than OR, so the WHERE has two alternatives: entries with
                    ' no EN_FILTER row for their idx, and entries whose filter row has whole_range
                    ' = 0. For example, idx 3 with whole_range 1 is dropped, idx 4 with
                    ' whole_range 0 is kept (its values are pruned later), and idx 5 with no
                    ' filter row is kept.
                    If iFilter > 0 Then
                        sSql = "SELECT AS_OBJECT_CONF.* FROM " & _
                               " AS_OBJECT_CONF LEFT OUTER JOIN (SELECT idx, whole_range FROM EN_FILTER WHERE (id_filter = " & iFilter & ")) MyFIlter ON AS_OBJECT_CONF.idx = MyFIlter.idx" & _
                               " WHERE (MyFIlter.idx IS NULL) AND (AS_OBJECT_CONF.key_object = " & iKO & ") AND (AS_OBJECT_CONF.visible <> 0) OR" & _
                               " (NOT (MyFIlter.idx IS NULL)) AND (AS_OBJECT_CONF.key_object = " & iKO & ") AND (AS_OBJECT_CONF.visible <> 0) AND (MyFIlter.whole_range = 0) ORDER BY AS_OBJECT_CONF.progressive"
                    Else
                        ' No filter: every visible entry of the key object, in progressive order.
                        sSql = "SELECT AS_OBJECT_CONF.* FROM(AS_OBJECT_CONF) WHERE (KEY_OBJECT = " & iKO & ") AND (VISIBLE <> 0) ORDER BY PROGRESSIVE"
                    End If


                    ' The remaining log lines of this function are written under the device
                    ' function's name, so search the log for that name too.
                    Ins2Log("GetCatalogueDeviceGeneralData", "KOCONF SQL:" & sSql)

                    sqlComm.CommandText = sSql
                    sqlDataAdapt.SelectCommand = sqlComm
                    RecordCount = sqlDataAdapt.Fill(dtkoconf)
                    If RecordCount > 0 Then
                        Ins2Log("GetCatalogueKeyObjectGeneralData", "Recordcount:" & RecordCount)
                        DS_out.Tables.Add(dtkoconf)

                        Dim dtBtCONFValue As New DataTable
                        dtBtCONFValue.TableName = "BTCONFVALUES"

                        ' This is an anti-join: a range value is excluded when its (idx, value)
                        ' pair appears in EN_FILTER_RANGE for the filter, and kept when no match
                        ' exists. The result adds idx and AS_OBJECT_CONF_Progessive columns that
                        ' the unfiltered branch lacks. Rows are sorted only by the entry's
                        ' progressive, so values within one entry follow the database's order.
                        If iFilter > 0 Then
                            sSql = "SELECT derivedtbl_1.key_conf as key_conf, derivedtbl_1.id_conf as id_conf, derivedtbl_1.value as value, derivedtbl_1.descr as descr, derivedtbl_1.descr_ext as descr_ext, derivedtbl_1.[default] as [default], derivedtbl_1.has_hidden as has_hidden, derivedtbl_1.hidden_link as hidden_link, derivedtbl_1.EN_CONF_RANGE_Progressive AS Progressive, derivedtbl_1.name as name, derivedtbl_1.idx as idx, derivedtbl_1.AS_OBJECT_CONF_Progessive" & _
                                    " FROM            (SELECT        AS_OBJECT_CONF.key_conf, EN_CONF_RANGE.id_conf, EN_CONF_RANGE.value, EN_CONF_RANGE.descr, EN_CONF_RANGE.descr_ext,  EN_CONF_RANGE.[default], EN_CONF_RANGE.has_hidden, EN_CONF_RANGE.hidden_link,  EN_CONF_RANGE.progressive AS EN_CONF_RANGE_Progressive, EN_CONF_RANGE.name,  AS_OBJECT_CONF.progressive AS AS_OBJECT_CONF_Progessive, AS_OBJECT_CONF.idx" & _
                                    " FROM            EN_CONF_RANGE INNER JOIN AS_OBJECT_CONF ON EN_CONF_RANGE.id_conf = AS_OBJECT_CONF.id_conf" & _
                                    " WHERE        (AS_OBJECT_CONF.visible <> 0) AND (AS_OBJECT_CONF.key_object = " & iKO & ")) derivedtbl_1 LEFT OUTER JOIN " & _
                                    "(SELECT        id_filter, idx, range, note" & _
                                    " FROM            EN_FILTER_RANGE WHERE        (id_filter = " & iFilter & ")) myFILTER ON derivedtbl_1.idx = myFILTER.idx AND derivedtbl_1.value = myFILTER.range WHERE        (myFILTER.idx IS NULL) ORDER BY derivedtbl_1.AS_OBJECT_CONF_Progessive "

                        Else
                            ' Without a filter, values are sorted by entry progressive and then
                            ' range progressive, keeping each entry's values grouped in display
                            ' order.
                            sSql = "SELECT AS_OBJECT_CONF.key_conf, EN_CONF_RANGE.id_conf, EN_CONF_RANGE.value, EN_CONF_RANGE.descr, EN_CONF_RANGE.descr_ext, EN_CONF_RANGE.[default], EN_CONF_RANGE.has_hidden, EN_CONF_RANGE.hidden_link, EN_CONF_RANGE.progressive,EN_CONF_RANGE.Name" & _
                                   " FROM            EN_CONF_RANGE INNER JOIN AS_OBJECT_CONF ON EN_CONF_RANGE.id_conf = AS_OBJECT_CONF.id_conf" & _
                                   " WHERE(AS_OBJECT_CONF.visible <> 0) And  (AS_OBJECT_CONF.key_object = " & iKO & ") ORDER BY AS_OBJECT_CONF.progressive, EN_CONF_RANGE.progressive"
                        End If


                        Ins2Log("GetCatalogueDeviceGeneralData", "BTCONFVALUES SQL:" & sSql)

                        sqlComm.CommandText = sSql
                        sqlDataAdapt.SelectCommand = sqlComm
                        RecordCount = sqlDataAdapt.Fill(dtBtCONFValue)
                        ' Range values are optional: an empty result adds no BTCONFVALUES table
                        ' and does not change the outcome.
                        If RecordCount > 0 Then
                            Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                            DS_out.Tables.Add(dtBtCONFValue)

                        End If


                        Dim dtBtObjfun As New DataTable
                        dtBtObjfun.TableName = "AS_OBJECT_FUNCTION"

                        ' Function ids are matched on id_object using the key-object number, and
                        ' the table is added only when rows exist.
                        sSql = "SELECT id_function FROM AS_OBJECT_FUNCTION WHERE id_object = " & iKO

                        Ins2Log("GetCatalogueDeviceGeneralData", "AS_OBJECT_FUNCTION SQL:" & sSql)

                        sqlComm.CommandText = sSql
                        sqlDataAdapt.SelectCommand = sqlComm
                        RecordCount = sqlDataAdapt.Fill(dtBtObjfun)
                        If RecordCount > 0 Then
                            Ins2Log("GetCatalogueDeviceGeneralData", "Recordcount:" & RecordCount)
                            DS_out.Tables.Add(dtBtObjfun)
                        End If

                        Ins2Log("GetCatalogueDeviceGeneralData", "Procedure Ok")
                        ' Success requires CATALOGUEKEYOBJECT and KOCONF to be non-empty.
                        ' BTCONFVALUES and AS_OBJECT_FUNCTION may be missing.
                        GetCatalogueKeyObjectGeneralData = enGetCatalogueKeyObjectGeneralData.enNoError

                    Else
                        ' The key object exists but has no visible configuration entries left
                        ' after filtering. CATALOGUEKEYOBJECT remains in DS_out.
                        GetCatalogueKeyObjectGeneralData = enGetCatalogueKeyObjectGeneralData.enDbDataError

                    End If
                Else
                    ' No key object matches the given number. DS_out has already been replaced by
                    ' an empty DataSet.
                    GetCatalogueKeyObjectGeneralData = enGetCatalogueKeyObjectGeneralData.enNoData

                End If
            Else
                GetCatalogueKeyObjectGeneralData = enGetCatalogueKeyObjectGeneralData.enDictionaryError
            End If
        Catch ex As Exception
            ' All failures, including conversion errors from the dictionary values and a
            ' connection that cannot be used, end here as enGenericError.
            Ins2Log("GetCatalogueDeviceGeneralData", ex.ToString)
            GetCatalogueKeyObjectGeneralData = enGetCatalogueKeyObjectGeneralData.enGenericError
        End Try
    End Function

#End Region
End Class
