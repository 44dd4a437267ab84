' Reads lookup data from the catalogue SQLite database and hands each result back as a DataSet
' holding one named DataTable. Every method follows the same path: it turns its inputs into a
' SELECT statement, binds a new SQLiteCommand to the shared lcSQLiteConnectionCatalogue through a
' new SQLiteDataAdapter, and fills the table. The outcome comes back as a method-specific enum,
' and the data comes back through the ByRef DS_out. Any exception is written to the log with
' Ins2Log and turned into enGenericError instead of being rethrown. Only the two lookups by
' ID_ITEM and KEY_SYSTEM attach lcSQLiteTransaction, and only while lcTransactionInAction is set.
Imports BtLogger
Imports System.Data
Imports System.Data.Common
Imports CalraVia.Core
Imports BTLibrary
Imports System.Data.SQLite



Partial Public Class SqlConnector


#Region "Select"
    ''' <summary>
    ''' Returns the id_bus values reachable from a key object (through its systems) or from a device
    ''' (through its systems) as table LIST_BUS. Returns enNoError with rows, enNoData with none,
    ''' enDictionaryError when the dictionary names neither filter, and enGenericError on any
    ''' exception.
    ''' </summary>
    Public Function GetCatalogueListBus(myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enGetCatalogueListBus
        Try
            Dim mySQL As String = ""
            Dim imFilterApplyd As Boolean = False
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetCatalogueListBus", "========= Start procedure =========")

            ' -1 stands for "not supplied". An input value of "-1" is therefore treated exactly
            ' like a missing key.
            Dim KeyObject As Integer = -1
            Dim ID_DEVICE As Integer = -1
            Dim ID_SYSTEM As Integer = -1


            ' Keys are upper-cased before matching, so "key_object" and "KEY_OBJECT" both select
            ' the key-object filter. If both spellings are present, the one enumerated later
            ' overwrites the earlier. Unknown keys are ignored.
            For Each item As KeyValuePair(Of String, String) In myDictionary
                Select Case item.Key.ToUpper
                    Case "KEY_OBJECT"
                        ' CInt throws on a value that is not numeric, for example "abc". The Catch
                        ' below turns that into enGenericError before any SQL runs.
                        KeyObject = CInt(item.Value)
                    Case "ID_DEVICE"
                        ID_DEVICE = CInt(item.Value)
                End Select
            Next

            ' KEY_OBJECT takes precedence: when both keys are given, ID_DEVICE is read but not
            ' used. For KEY_OBJECT=7 the query joins EN_KEY_OBJECT -> AS_OBJECT_SYSTEM ->
            ' AS_BUS_SYSTEM -> EN_BUS and ends with "WHERE(EN_KEY_OBJECT.key_object = 7)".
            If KeyObject <> -1 Then
                mySQL = "SELECT EN_BUS.id_bus FROM EN_KEY_OBJECT INNER JOIN AS_OBJECT_SYSTEM ON EN_KEY_OBJECT.key_object = AS_OBJECT_SYSTEM.key_object INNER JOIN AS_BUS_SYSTEM ON AS_OBJECT_SYSTEM.id_system = AS_BUS_SYSTEM.id_system INNER JOIN EN_BUS ON AS_BUS_SYSTEM.id_bus = EN_BUS.id_bus WHERE(EN_KEY_OBJECT.key_object = " & KeyObject & ")"
                imFilterApplyd = True
            ElseIf ID_DEVICE <> -1 Then
                ' The device path skips EN_DEVICE and goes from AS_DEVICE_SYSTEM to the buses of
                ' the same systems. A bus shared by several systems of the device can therefore
                ' appear more than once.
                mySQL = "SELECT EN_BUS.id_bus FROM AS_BUS_SYSTEM INNER JOIN EN_BUS ON AS_BUS_SYSTEM.id_bus = EN_BUS.id_bus INNER JOIN AS_DEVICE_SYSTEM ON AS_BUS_SYSTEM.id_system = AS_DEVICE_SYSTEM.id_system WHERE(AS_DEVICE_SYSTEM.id_device = " & ID_DEVICE & " )"
                imFilterApplyd = True
            End If

            ' On the enDictionaryError path DS_out is never assigned, so the caller keeps whatever
            ' it passed in.
            If imFilterApplyd = True Then
                Ins2Log("GetCatalogueListBus", "LIST_BUS SQL:" & mySQL)

                ' DS_out is replaced before the query runs. If Fill fails, the caller still
                ' receives a new, empty DataSet along with enGenericError.
                DS_out = New DataSet()

                Dim myTable As New DataTable
                myTable.TableName = "LIST_BUS"


                myCommand.CommandText = mySQL
                myDataAdapter.SelectCommand = myCommand
                ' Fill on a DbDataAdapter opens the connection if it is closed and closes it again
                ' afterwards, so the method works whether or not the shared connection is already
                ' open.
                myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


                Dim recordCount As Integer = myDataAdapter.Fill(myTable)
                Ins2Log("GetCatalogueListBus", "Recordcount:" & recordCount)

                ' The table is added only when rows came back. On enNoData, DS_out holds no
                ' tables, and callers must not index Tables(0).
                If recordCount > 0 Then
                    DS_out.Tables.Add(myTable)
                    Ins2Log("GetCatalogueListBus", "Procedure Ok")
                    Return enGetCatalogueListBus.enNoError
                Else
                    Return enGetCatalogueListBus.enNoData
                End If
            Else
                Return enGetCatalogueListBus.enDictionaryError
            End If
        Catch ex As Exception
            Ins2Log("GetCatalogueListBus", ex.ToString())
            Return enGetCatalogueListBus.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Same flow, inputs and return rules as GetCatalogueListBus, but returns id_system values as
    ''' table LIST_SYSTEM.
    ''' </summary>
    Public Function GetCatalogueListSystem(myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enGetCatalogueListSystem
        Try
            Dim mySQL As String = ""
            Dim imFilterApplyd As Boolean = False
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetCatalogueListSystem", "========= Start procedure =========")

            Dim KeyObject As Integer = -1
            Dim ID_DEVICE As Integer = -1
            Dim ID_SYSTEM As Integer = -1


            For Each item As KeyValuePair(Of String, String) In myDictionary
                Select Case item.Key.ToUpper
                    Case "KEY_OBJECT"
                        KeyObject = CInt(item.Value)
                    Case "ID_DEVICE"
                        ID_DEVICE = CInt(item.Value)
                End Select
            Next

            ' For KEY_OBJECT the systems come straight from AS_OBJECT_SYSTEM joined to EN_SYSTEM,
            ' one row per association.
            If KeyObject <> -1 Then
                mySQL = "SELECT EN_SYSTEM.id_system FROM EN_KEY_OBJECT INNER JOIN AS_OBJECT_SYSTEM ON EN_KEY_OBJECT.key_object = AS_OBJECT_SYSTEM.key_object INNER JOIN EN_SYSTEM ON AS_OBJECT_SYSTEM.id_system = EN_SYSTEM.id_system WHERE(EN_KEY_OBJECT.key_object = " & KeyObject & ")"
                imFilterApplyd = True
            ElseIf ID_DEVICE <> -1 Then
                ' For ID_DEVICE the path is EN_DEVICE -> AS_DEVICE_SYSTEM -> EN_SYSTEM. A device
                ' with no system association yields enNoData rather than an error.
                mySQL = "SELECT EN_SYSTEM.id_system FROM EN_DEVICE INNER JOIN AS_DEVICE_SYSTEM ON EN_DEVICE.id_device = AS_DEVICE_SYSTEM.id_device INNER JOIN EN_SYSTEM ON AS_DEVICE_SYSTEM.id_system = EN_SYSTEM.id_system WHERE(EN_DEVICE.id_device =" & ID_DEVICE & " )"
                imFilterApplyd = True
            End If

            If imFilterApplyd = True Then
                Ins2Log("GetCatalogueListSystem", "LIST_SYSTEM SQL:" & mySQL)

                DS_out = New DataSet()

                Dim myTable As New DataTable
                myTable.TableName = "LIST_SYSTEM"


                myCommand.CommandText = mySQL
                myDataAdapter.SelectCommand = myCommand
                myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


                Dim recordCount As Integer = myDataAdapter.Fill(myTable)
                Ins2Log("GetCatalogueListSystem", "Recordcount:" & recordCount)

                If recordCount > 0 Then
                    DS_out.Tables.Add(myTable)
                    Ins2Log("GetCatalogueListSystem", "Procedure Ok")
                    Return enGetCatalogueListSystem.enNoError
                Else
                    Return enGetCatalogueListSystem.enNoData
                End If
            Else
                Return enGetCatalogueListSystem.enDictionaryError
            End If
        Catch ex As Exception
            Ins2Log("GetCatalogueListSystem", ex.ToString())
            Return enGetCatalogueListSystem.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct id_device values matching every supplied filter (AND-combined) as table
    ''' LIST_DEVICE. Each recognised key adds one WHERE term and one bound parameter, and flags
    ''' decide which join tables the terms need. An empty dictionary, or one with only unknown keys,
    ''' returns every device, so this method has no dictionary-error outcome.
    ''' </summary>
    Public Function GetDevice4Catalogue(myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enGetDevice4Catalogue
        Try
            Dim mySQL As String = ""
            Dim imFilterApplyd As Boolean = False
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetDevice4Catalogue", "========= Start procedure =========")

            Dim Filter As String = ""
            Dim ConfigModeEnable As Boolean = False
            Dim ID_SYSTEM_ID_BUS As Boolean = False
            Dim JOINAS_BUS_SYSTEM As Boolean = False


            For Each item As KeyValuePair(Of String, String) In myDictionary
                Select Case item.Key.ToUpper
                    Case "ID_BUS"
                        ' The placeholder number is the parameter count before the matching
                        ' AddWithValue, so each term and its parameter share an index. With
                        ' ID_BUS=2 and ID_FAMILY=9 the filter becomes " WHERE
                        ' (AS_BUS_SYSTEM.id_bus = @p0 )  AND (EN_DEVICE.id_family = @p1) ", with
                        ' @p0="2" and @p1="9".
                        If Filter = "" Then
                            Filter = " WHERE (AS_BUS_SYSTEM.id_bus = @p" & myCommand.Parameters.Count & " ) "
                        Else
                            Filter = Filter & " AND (AS_BUS_SYSTEM.id_bus = @p" & myCommand.Parameters.Count & " ) "
                        End If
                        ' Values are bound as the strings from the dictionary, so no CInt
                        ' conversion happens here and a non-numeric value does not throw at this
                        ' point.
                        myCommand.Parameters.AddWithValue("@p" & myCommand.Parameters.Count, item.Value)

                        ' A bus filter needs both joins, because AS_BUS_SYSTEM is reached only
                        ' through AS_DEVICE_SYSTEM.id_system.
                        ID_SYSTEM_ID_BUS = True
                        JOINAS_BUS_SYSTEM = True
                    Case "ID_SYSTEM"
                        If Filter = "" Then
                            Filter = " WHERE (AS_DEVICE_SYSTEM.id_system = @p" & myCommand.Parameters.Count & ") "
                        Else
                            Filter = Filter & " AND (AS_DEVICE_SYSTEM.id_system = @p" & myCommand.Parameters.Count & ") "
                        End If
                        myCommand.Parameters.AddWithValue("@p" & myCommand.Parameters.Count, item.Value)

                        ' A system filter needs only AS_DEVICE_SYSTEM. JOINAS_BUS_SYSTEM stays
                        ' unset unless ID_BUS is also supplied.
                        ID_SYSTEM_ID_BUS = True
                    Case "ID_FAMILY"
                        If Filter = "" Then
                            Filter = " WHERE (EN_DEVICE.id_family = @p" & myCommand.Parameters.Count & ") "
                        Else
                            Filter = Filter & " AND (EN_DEVICE.id_family = @p" & myCommand.Parameters.Count & ") "
                        End If
                        myCommand.Parameters.AddWithValue("@p" & myCommand.Parameters.Count, item.Value)
                    Case "ID_BRAND"
                        If Filter = "" Then
                            Filter = " WHERE (EN_DEVICE.id_brand = @p" & myCommand.Parameters.Count & ") "
                        Else
                            Filter = Filter & " AND (EN_DEVICE.id_brand = @p" & myCommand.Parameters.Count & ") "
                        End If
                        myCommand.Parameters.AddWithValue("@p" & myCommand.Parameters.Count, item.Value)
                    Case "ID_LINE"
                        If Filter = "" Then
                            Filter = " WHERE (EN_DEVICE.id_line = @p" & myCommand.Parameters.Count & ") "
                        Else
                            Filter = Filter & " AND (EN_DEVICE.id_line = @p" & myCommand.Parameters.Count & ") "
                        End If
                        myCommand.Parameters.AddWithValue("@p" & myCommand.Parameters.Count, item.Value)
                    Case "CONFIG_MODE"
                        If Filter = "" Then
                            Filter = " WHERE (AS_ITEM_CONFIG_MODE.config_mode = @p" & myCommand.Parameters.Count & ") "
                        Else
                            Filter = Filter & " AND (AS_ITEM_CONFIG_MODE.config_mode = @p" & myCommand.Parameters.Count & ") "
                        End If
                        myCommand.Parameters.AddWithValue("@p" & myCommand.Parameters.Count, item.Value)


                        ' The config-mode term lives on AS_ITEM_CONFIG_MODE, which is reached from
                        ' the device through id_item, so it needs its own join.
                        ConfigModeEnable = True
                End Select
            Next


            ' DISTINCT collapses the duplicates the joins produce, for example a device linked to
            ' three matching systems would otherwise appear three times.
            mySQL = "SELECT DISTINCT EN_DEVICE.id_device FROM EN_DEVICE "
            If ConfigModeEnable = True Then mySQL = mySQL & " INNER JOIN AS_ITEM_CONFIG_MODE ON EN_DEVICE.id_item = AS_ITEM_CONFIG_MODE.id_item  "
            ' This join must be appended before the AS_BUS_SYSTEM join, because that one refers to
            ' AS_DEVICE_SYSTEM in its ON clause.
            If ID_SYSTEM_ID_BUS = True Then mySQL = mySQL & " INNER JOIN AS_DEVICE_SYSTEM ON EN_DEVICE.id_device = AS_DEVICE_SYSTEM.id_device "
            If JOINAS_BUS_SYSTEM = True Then mySQL = mySQL & " INNER JOIN AS_BUS_SYSTEM ON AS_DEVICE_SYSTEM.id_system = AS_BUS_SYSTEM.id_system "

            ' Filter is either empty or starts with WHERE, so it can be appended directly after
            ' the joins and before ORDER BY.
            mySQL = mySQL & Filter
            mySQL = mySQL & " ORDER BY EN_DEVICE.id_device "

            Ins2Log("GetDevice4Catalogue", "LIST_BUS SQL:" & mySQL)

            DS_out = New DataSet()

            Dim myTable As New DataTable
            myTable.TableName = "LIST_DEVICE"


            myCommand.CommandText = mySQL
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


            Dim recordCount As Integer = myDataAdapter.Fill(myTable)
            Ins2Log("GetDevice4Catalogue", "Recordcount:" & recordCount)

            ' Same contract as the list methods: LIST_DEVICE is added only when rows came back.
            ' Otherwise DS_out stays an empty DataSet and enNoData is returned.
            If recordCount > 0 Then
                DS_out.Tables.Add(myTable)
                Ins2Log("GetDevice4Catalogue", "Procedure Ok")
                Return enGetDevice4Catalogue.enNoError
            Else
                Return enGetDevice4Catalogue.enNoData
            End If
        Catch ex As Exception
            Ins2Log("GetDevice4Catalogue", ex.ToString())
            Return enGetDevice4Catalogue.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns the collections of a key object and/or a system as table LIST_COLLECTION. Each row
    ''' carries the key object, the collection's identifiers and XML keys, its description, and the
    ''' collection type's xml_key_collection.
    ''' </summary>
    Public Function GetCatalogueCollection4KeyObject(KeyObject As Integer, ID_SYSTEM As Integer, ByRef DS_out As DataSet) As enGetCatalogueCollection4KeyObject
        Try
            Dim mySQL As String = ""
            Dim imFilterApplyd As Boolean = False
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetCatalogueCollection4KeyObject", "========= Start procedure =========")

            Dim Filter As String = ""


            mySQL = "SELECT AS_OBJECT_COLLECTION.key_object, EN_COLLECTION.id_collection, EN_COLLECTION.id_system, EN_COLLECTION.id_collection_type, EN_COLLECTION.xml_key_conf, EN_COLLECTION.xml_key_value, EN_COLLECTION.collection_desc, EN_COLLECTION_TYPE.xml_key_collection FROM AS_OBJECT_COLLECTION INNER JOIN EN_COLLECTION ON AS_OBJECT_COLLECTION.id_collection = EN_COLLECTION.id_collection INNER JOIN EN_COLLECTION_TYPE ON EN_COLLECTION.id_collection_type = EN_COLLECTION_TYPE.id_collection_type "
            ' Only positive values filter: zero or a negative KeyObject is treated as "any key
            ' object".
            If KeyObject > 0 Then
                Filter = " WHERE (AS_OBJECT_COLLECTION.key_object = " & KeyObject & ") "
            End If

            ' The ID_SYSTEM term either opens the WHERE clause or extends it with AND. KeyObject=5
            ' and ID_SYSTEM=3 give " WHERE (AS_OBJECT_COLLECTION.key_object = 5)  AND
            ' (EN_COLLECTION.id_system = 3) ". With both values at 0 or below, every collection is
            ' returned.
            If ID_SYSTEM > 0 Then
                If Filter = "" Then
                    Filter = " WHERE "
                Else
                    Filter = Filter & " AND "
                End If

                Filter = Filter & " (EN_COLLECTION.id_system = " & ID_SYSTEM & ") "
            End If

            mySQL = mySQL & Filter

            ' Ordering by id_collection keeps the rows in a stable order across calls.
            mySQL = mySQL & " ORDER BY EN_COLLECTION.id_collection"

            Ins2Log("GetCatalogueCollection4KeyObject", "LIST_BUS SQL:" & mySQL)

            DS_out = New DataSet()

            Dim myTable As New DataTable
            myTable.TableName = "LIST_COLLECTION"


            myCommand.CommandText = mySQL
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


            Dim recordCount As Integer = myDataAdapter.Fill(myTable)
            Ins2Log("GetCatalogueCollection4KeyObject", "Recordcount:" & recordCount)

            ' enNoData means no collection matched. The DataSet then has no LIST_COLLECTION table.
            If recordCount > 0 Then
                DS_out.Tables.Add(myTable)
                Ins2Log("GetCatalogueCollection4KeyObject", "Procedure Ok")
                Return enGetCatalogueCollection4KeyObject.enNoError
            Else
                Return enGetCatalogueCollection4KeyObject.enNoData
            End If
        Catch ex As Exception
            Ins2Log("GetDevice4Catalogue", ex.ToString())
            Return enGetCatalogueCollection4KeyObject.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns rows of AS_ITEM_VIRGIN_OBJECT, optionally limited to one ID_ITEM, as a table of the
    ''' same name. Without an ID_ITEM key every row of the table is returned.
    ''' </summary>
    Public Function GetAllowedVirginKeyObject4Device(myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enGetAllowedVirginKeyObject4Device
        Try
            Dim mySQL As String = ""
            Dim imFilterApplyd As Boolean = False
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetAllowedVirginKeyObject4Device", "========= Start procedure =========")

            Dim Filter As String = ""
            Dim ConfigModeEnable As Boolean = False
            Dim ID_SYSTEM_ID_BUS As Boolean = False
            Dim JOINAS_BUS_SYSTEM As Boolean = False


            For Each item As KeyValuePair(Of String, String) In myDictionary
                Select Case item.Key.ToUpper
                    Case "ID_ITEM"
                        ' The filter is assigned rather than appended, and the parameters are
                        ' cleared before adding. If two spellings of ID_ITEM are present, only the
                        ' last one enumerated is used, and @ID_ITEM is bound exactly once.
                        Filter = " WHERE ID_ITEM = @ID_ITEM "
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.AddWithValue("@ID_ITEM", item.Value)
                End Select
            Next


            mySQL = "SELECT * FROM AS_ITEM_VIRGIN_OBJECT "
            mySQL = mySQL & Filter


            ' Rows are ordered by SLOTS first and then VIRGIN_KEY_OBJECT, which fixes the order
            ' within each slot value.
            mySQL = mySQL & " ORDER BY SLOTS,VIRGIN_KEY_OBJECT "

            Ins2Log("GetAllowedVirginKeyObject4Device", "AS_ITEM_VIRGIN_OBJECT SQL:" & mySQL)

            DS_out = New DataSet()

            Dim myTable As New DataTable
            myTable.TableName = "AS_ITEM_VIRGIN_OBJECT"


            myCommand.CommandText = mySQL
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


            Dim recordCount As Integer = myDataAdapter.Fill(myTable)
            Ins2Log("GetAllowedVirginKeyObject4Device", "Recordcount:" & recordCount)

            ' An ID_ITEM with no associations gives enNoData and a DataSet with no tables.
            If recordCount > 0 Then
                DS_out.Tables.Add(myTable)
                Ins2Log("GetAllowedVirginKeyObject4Device", "Procedure Ok")
                Return enGetAllowedVirginKeyObject4Device.enNoError
            Else
                Return enGetAllowedVirginKeyObject4Device.enNoData
            End If
        Catch ex As Exception
            Ins2Log("GetAllowedVirginKeyObject4Device", ex.ToString())
            Return enGetAllowedVirginKeyObject4Device.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns rows of AS_OBJECT_VIRGIN_OBJECT, optionally limited to one VIRGIN_KEY_OBJECT, as a
    ''' table of the same name, ordered by VIRGIN_KEY_OBJECT.
    ''' </summary>
    Public Function GetAllowedKeyObject4VirginKeyO(myDictionary As Dictionary(Of String, String), ByRef DS_out As DataSet) As enGetAllowedKeyObject4VirginKeyO
        Try
            Dim mySQL As String = ""
            Dim imFilterApplyd As Boolean = False
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetAllowedKeyObject4VirginKeyO", "========= Start procedure =========")

            Dim Filter As String = ""
            Dim ConfigModeEnable As Boolean = False
            Dim ID_SYSTEM_ID_BUS As Boolean = False
            Dim JOINAS_BUS_SYSTEM As Boolean = False


            For Each item As KeyValuePair(Of String, String) In myDictionary
                Select Case item.Key.ToUpper
                    Case "VIRGIN_KEY_OBJECT"
                        ' Same overwrite rule as the ID_ITEM lookup: the last matching key wins,
                        ' and the cleared parameter list holds only @VIRGIN_KEY_OBJECT.
                        Filter = " WHERE VIRGIN_KEY_OBJECT = @VIRGIN_KEY_OBJECT "
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.AddWithValue("@VIRGIN_KEY_OBJECT", item.Value)
                End Select
            Next


            mySQL = "SELECT * FROM AS_OBJECT_VIRGIN_OBJECT "
            mySQL = mySQL & Filter


            mySQL = mySQL & " ORDER BY VIRGIN_KEY_OBJECT "

            Ins2Log("GetAllowedKeyObject4VirginKeyO", "AS_OBJECT_VIRGIN_OBJECT SQL:" & mySQL)

            DS_out = New DataSet()

            Dim myTable As New DataTable
            myTable.TableName = "AS_OBJECT_VIRGIN_OBJECT"


            myCommand.CommandText = mySQL
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


            Dim recordCount As Integer = myDataAdapter.Fill(myTable)
            Ins2Log("GetAllowedKeyObject4VirginKeyO", "Recordcount:" & recordCount)

            If recordCount > 0 Then
                DS_out.Tables.Add(myTable)
                Ins2Log("GetAllowedKeyObject4VirginKeyO", "Procedure Ok")
                Return enGetAllowedKeyObject4VirginKeyO.enNoError
            Else
                Return enGetAllowedKeyObject4VirginKeyO.enNoData
            End If
        Catch ex As Exception
            Ins2Log("GetAllowedKeyObject4VirginKeyO", ex.ToString())
            Return enGetAllowedKeyObject4VirginKeyO.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole EN_OBJECT_DEVICE_FAMILY table, unfiltered, as a table of the same name.
    ''' enNoData means the table is empty.
    ''' </summary>
    Public Function GetFamily(ByRef DS_out As DataSet) As enGetFamily
        Try
            Dim mySQL As String = ""
            Dim imFilterApplyd As Boolean = False
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetFamily", "========= Start procedure =========")

            ' Ordering by PROGRESSIVE ASC gives the families in the sequence stored in that
            ' column, not in id order.
            mySQL = "SELECT * FROM EN_OBJECT_DEVICE_FAMILY ORDER BY PROGRESSIVE ASC"
            Ins2Log("GetFamily", "EN_OBJECT_DEVICE_FAMILY SQL:" & mySQL)

            DS_out = New DataSet()

            Dim myTable As New DataTable
            myTable.TableName = "EN_OBJECT_DEVICE_FAMILY"


            myCommand.CommandText = mySQL
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


            Dim recordCount As Integer = myDataAdapter.Fill(myTable)
            Ins2Log("GetFamily", "Recordcount:" & recordCount)

            If recordCount > 0 Then
                DS_out.Tables.Add(myTable)
                Ins2Log("GetFamily", "Procedure Ok")
                Return enGetFamily.enNoError
            Else
                Return enGetFamily.enNoData
            End If
        Catch ex As Exception
            Ins2Log("GetFamily", ex.ToString())
            Return enGetFamily.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns the AS_OBJECT_ITEM rows for one ID_ITEM. Unlike the catalogue list methods, finding
    ''' no rows is not an error: the result is still enNoError.
    ''' </summary>
    Public Function GetConditionbyID_ITEM(ID_ITEM As Integer, ByRef DS_out As DataSet) As enResultGetConditionbyID_ITEM
        Try
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetConditionbyID_ITEM", "========= Start procedure =========")
            ' ID_ITEM is an Integer, so the concatenated text is always a plain number, for
            ' example "WHERE ID_ITEM=12 ".
            Dim SQL As String = "SELECT * FROM AS_OBJECT_ITEM WHERE ID_ITEM=" & ID_ITEM & " "
            Ins2Log("GetConditionbyID_ITEM", "SQL:" & SQL)

            DS_out = New DataSet

            ' While lcTransactionInAction is set, the command joins lcSQLiteTransaction, so this
            ' read takes part in the transaction currently in progress.
            If lcTransactionInAction Then
                myCommand.Transaction = lcSQLiteTransaction
            End If

            Dim myTable As New DataTable
            myTable.TableName = "AS_OBJECT_ITEM"


            myCommand.CommandText = SQL
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


            Dim recordCount As Integer = myDataAdapter.Fill(myTable)
            Ins2Log("GetConditionbyID_ITEM", "Recordcount:" & recordCount)

            ' The table is added only when rows exist. Callers must check DS_out.Tables.Count,
            ' because enNoError is returned either way.
            If recordCount > 0 Then
                DS_out.Tables.Add(myTable)

            End If

            Return enResultGetConditionbyID_ITEM.enNoError
        Catch ex As Exception
            Ins2Log("GetConditionbyID_ITEM", ex.ToString())
            Return enResultGetConditionbyID_ITEM.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Returns the CONF_SYMBOL_REF rows whose KEY_SYSTEM equals the given key, joining the running
    ''' transaction when one is active.
    ''' </summary>
    Public Function GetCONF_SYMBOL_REFbyKey_System(Key_System As String, ByRef DS_out As DataSet) As enResultGetCONF_SYMBOL_REFbyKey_System

        Try
            Dim myCommand As New SQLite.SQLiteCommand
            Dim myDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetCONF_SYMBOL_REFbyKey_System", "========= Start procedure =========")
            Dim SQL As String = "SELECT * FROM CONF_SYMBOL_REF WHERE KEY_SYSTEM=@KEY_SYSTEM "
            ' If(Key_System, "") binds an empty string in place of Nothing, so the parameter
            ' always has a string value.
            myCommand.Parameters.AddWithValue("@KEY_SYSTEM", If(Key_System, ""))
            Ins2Log("GetCONF_SYMBOL_REFbyKey_System", "SQL:" & SQL)

            DS_out = New DataSet

            If lcTransactionInAction Then
                myCommand.Transaction = lcSQLiteTransaction
            End If

            Dim myTable As New DataTable
            myTable.TableName = "CONF_SYMBOL_REF"


            myCommand.CommandText = SQL
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue


            Dim recordCount As Integer = myDataAdapter.Fill(myTable)
            Ins2Log("GetCONF_SYMBOL_REFbyKey_System", "Recordcount:" & recordCount)


            ' The table is added even when Fill returned zero rows. On enNoError,
            ' DS_out.Tables("CONF_SYMBOL_REF") always exists, and an empty result is seen as a
            ' table with no rows.
            DS_out.Tables.Add(myTable)

            Return enResultGetCONF_SYMBOL_REFbyKey_System.enNoError
        Catch ex As Exception
            Ins2Log("GetCONF_SYMBOL_REFbyKey_System", ex.ToString())
            Return enResultGetCONF_SYMBOL_REFbyKey_System.enGenericError
        End Try
    End Function

#End Region

End Class
