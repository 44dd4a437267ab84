' Reads and writes runtime records in an SQLite project database over the shared connection
' lcSQLiteConnectionPrj. Each command joins lcSQLiteTransaction whenever lcTransactionInAction is
' set, so a caller can group several of these calls into one transaction.
' GetNumerKeyObject4Collection finds a collection of a system and counts its objects of a given
' key. DeleteKeyObject clears one object from five tables, and the status methods read current
' device or object status, read or list history entries, or append history and then update or
' create the current status. Every method logs its SQL through Ins2Log and catches exceptions,
' returning a failure value instead of throwing.
Imports System.Data.SQLite
Imports System.Xml.XPath
Imports Calravia.ClassLibrary
Imports CyneVex.Error_History
Imports CalraVia.Magrathea.GenericXmlObject
Imports System.Collections.ObjectModel
Imports calraVia.Magrathea.Datamanager.ArchiveStruct

Partial Public Class SqlConnector

#Region "RT_Collection"

#Region "Read"

    ''' <summary>
    ''' Returns True with ID_RT_COLLECTION and NUMOBJ taken from the first row of the first query
    ''' that finds something. It returns False when neither query finds a row or an exception
    ''' occurs, and in that case the ByRef outputs keep the caller's values. The three string
    ''' filters are optional: a filter passed as an empty string adds no condition. Example: system
    ''' 2 has collection 5 holding three objects of key 7 and collection 6 holding none. A call with
    ''' KeyObjectIn 7 and no filters gets the row (5, 3) from the first query.
    ''' </summary>
    Public Function GetNumerKeyObject4Collection(ByVal KeyObjectIn As Integer _
                                                 , ByVal ID_RT_SYSTEM As Integer _
                                                 , ByVal xml_key_collection As String _
                                                 , ByVal key_conf_collection As String _
                                                 , ByVal key_value_collection As String _
                                                 , ByRef ID_RT_COLLECTION As Integer _
                                                 , ByRef NUMOBJ As Integer) As Boolean

        Dim Command As SQLiteCommand
        Dim Adapter As SQLiteDataAdapter
        Dim FromDataBase As DataTable
        Dim sqlfrase As String
        Dim Wherefrase As String
        Dim RecCnt As Integer
        Try

            Ins2Log("GetNumerKeyObject4Collection", "========= Start procedure =========")

            Command = New SQLiteCommand()
            Adapter = New SQLiteDataAdapter()
            ' Wherefrase collects only the filters that were given, joined with AND. Each filter
            ' is bound as a named parameter on Command rather than written into the text.
            Wherefrase = ""

            FromDataBase = New DataTable("COLLECTION")

            If xml_key_collection <> "" Then
                Wherefrase = " (RT_COLLECTION_OBJECTS.collection_type = @xml_key_collection) "
                Command.Parameters.AddWithValue("@xml_key_collection", xml_key_collection)
            End If
            If key_conf_collection <> "" Then
                If Wherefrase <> "" Then Wherefrase = Wherefrase & " AND  "
                Wherefrase = Wherefrase & " (RT_COLLECTION_OBJECTS.key_conf_collection = @key_conf_collection)  "
                Command.Parameters.AddWithValue("@key_conf_collection", key_conf_collection)
            End If
            If key_value_collection <> "" Then
                If Wherefrase <> "" Then Wherefrase = Wherefrase & " AND  "
                Wherefrase = Wherefrase & " (RT_COLLECTION_OBJECTS.key_value_collection = @key_value_collection)  "
                Command.Parameters.AddWithValue("@key_value_collection", key_value_collection)
            End If

            ' The inner join means only collections holding at least one object of KeyObjectIn
            ' form a group. A matching collection with no such object gives no row here, not a row
            ' with a count of 0, which is why the fallback query below exists.
            sqlfrase = "SELECT RT_COLLECTION_OBJECTS.id_collection, COUNT(RT_OBJECT.id_rt_object) AS CountOBJ " & _
                       "FROM RT_OBJECT INNER JOIN RT_COLLECTION_OBJECTS " & _
                       "ON RT_OBJECT.id_collection = RT_COLLECTION_OBJECTS.id_collection " & _
                       "WHERE (RT_OBJECT.key_object = " & KeyObjectIn & " AND RT_COLLECTION_OBJECTS.id_system =" & ID_RT_SYSTEM & ") "

            ' The optional filters are appended before GROUP BY. For example, with only
            ' key_conf_collection given, the condition becomes (key_object = 7 AND id_system = 2)
            ' AND (key_conf_collection = @key_conf_collection).
            If Wherefrase <> "" Then sqlfrase = sqlfrase & " AND " & Wherefrase
            sqlfrase = sqlfrase & " GROUP BY RT_COLLECTION_OBJECTS.id_collection"

            Ins2Log("GetNumerKeyObject4Collection", "SQL:" & sqlfrase)

            ' The command is enlisted in the active transaction on the shared connection, as every
            ' command in this class is.
            If lcTransactionInAction = True Then Command.Transaction = lcSQLiteTransaction
            Command.CommandText = sqlfrase
            Adapter.SelectCommand = Command

            Adapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            ' Fill returns the number of rows added to FromDataBase, one row per matching
            ' collection.
            RecCnt = Adapter.Fill(FromDataBase)
            If RecCnt > 0 Then
                Ins2Log("GetNumerKeyObject4Collection", "Recordcount:" & RecCnt)
                If FromDataBase.Rows.Count > 0 Then
                    ' Only the first row is read and Exit For stops the loop, so when several
                    ' collections match, the rest are ignored. A DBNull count is reported as 0.
                    For Each row_item In FromDataBase.Rows
                        ID_RT_COLLECTION = row_item.item("id_collection")
                        If IsDBNull(row_item.item("CountOBJ")) Then
                            NUMOBJ = 0
                        Else
                            NUMOBJ = row_item.item("CountOBJ")
                        End If
                        Exit For
                    Next
                    Return True
                Else
                    Return False
                End If
            Else

                ' The fallback reuses Command, so the filter parameters added above still bind the
                ' same names that Wherefrase repeats in this second query.
                FromDataBase = New DataTable()

                ' Without the join to RT_OBJECT, any collection of the system that passes the
                ' filters qualifies. NUMOBJ is then forced to 0 because no object of the key was
                ' counted.
                sqlfrase = "SELECT RT_COLLECTION_OBJECTS.id_collection " & _
                           "FROM RT_COLLECTION_OBJECTS " & _
                           "WHERE RT_COLLECTION_OBJECTS.id_system =" & ID_RT_SYSTEM & " "

                If Wherefrase <> "" Then sqlfrase = sqlfrase & " AND " & Wherefrase

                Ins2Log("GetNumerKeyObject4Collection", "SQL:" & sqlfrase)

                Command.CommandText = sqlfrase
                If lcTransactionInAction = True Then Command.Transaction = lcSQLiteTransaction
                Adapter.SelectCommand = Command

                Adapter.SelectCommand.Connection = lcSQLiteConnectionPrj

                RecCnt = Adapter.Fill(FromDataBase)

                If RecCnt > 0 Then
                    Ins2Log("GetNumerKeyObject4Collection", "Recordcount:" & RecCnt)
                    If FromDataBase.Rows.Count > 0 Then
                        For Each row_item In FromDataBase.Rows
                            ID_RT_COLLECTION = row_item.item("id_collection")
                            NUMOBJ = 0
                            Exit For
                        Next
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' Both queries came back empty, so no collection of this system passes the
                    ' filters.
                    Return False
                End If
            End If

        Catch ex As Exception
            ' An exception gives the same False as a search that found nothing, so callers cannot
            ' tell the two apart from the result.
            Ins2Log("GetNumerKeyObject4Collection", ex.ToString)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Result codes for DeleteKeyObject. The members without explicit values take 2, 3 and 4 after
    ''' enGenericError = 1. The method below returns only enNoError or enGenericError.
    ''' </summary>
    Public Enum enDeleteKeyObject
        enNoError = 0
        enGenericError = 1
        enNoData
        enKeyObjectUnknown
        enKeyConfUnknown
    End Enum
    ''' <summary>
    ''' Deletes every row for ID_RT_OBJECT from RT_OBJECT, RT_OBJECT_CONF, RT_OBJECT_IN_STRUCT,
    ''' RT_AS_KO_DEVICE and RT_AS_BUS_INTERFACE, in that order, with one reused command. A table
    ''' with no matching row does not count as a failure, so an unknown id still returns enNoError.
    ''' An exception stops the sequence at that table, and deletes already done stay in place unless
    ''' the caller's transaction is rolled back.
    ''' </summary>
    Public Function DeleteKeyObject(ByVal ID_RT_OBJECT As Integer) As enDeleteKeyObject

        Try

            Ins2Log("DeleteKeyObject", "========= Start procedure =========")

            Dim lcSQLCommand As New SQLiteCommand()

            ' The transaction is set once, before the first statement, so all five deletes run
            ' inside it.
            If lcTransactionInAction Then lcSQLCommand.Transaction = lcSQLiteTransaction
            Dim RecAffected As Integer

            Dim sqldelete As String
            sqldelete = "DELETE FROM  RT_OBJECT WHERE ID_RT_OBJECT = " & ID_RT_OBJECT

            lcSQLCommand.CommandText = sqldelete
            Ins2Log("DeleteKeyObject", "SQL:" & sqldelete)
            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            RecAffected = lcSQLCommand.ExecuteNonQuery()

            If RecAffected <= 0 Then
            End If

            ' Only CommandText changes between statements. The same command object, with its
            ' transaction and connection, is reused for each table.
            sqldelete = "DELETE FROM  RT_OBJECT_CONF WHERE ID_RT_OBJECT = " & ID_RT_OBJECT

            lcSQLCommand.CommandText = sqldelete
            Ins2Log("DeleteKeyObject", "SQL:" & sqldelete)
            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            RecAffected = lcSQLCommand.ExecuteNonQuery()

            If RecAffected <= 0 Then
            End If

            sqldelete = "DELETE FROM  RT_OBJECT_IN_STRUCT WHERE ID_RT_OBJECT = " & ID_RT_OBJECT

            lcSQLCommand.CommandText = sqldelete
            Ins2Log("DeleteKeyObject", "SQL:" & sqldelete)
            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            RecAffected = lcSQLCommand.ExecuteNonQuery()

            If RecAffected <= 0 Then
            End If

            sqldelete = "DELETE FROM  RT_AS_KO_DEVICE WHERE ID_RT_OBJECT = " & ID_RT_OBJECT

            lcSQLCommand.CommandText = sqldelete
            Ins2Log("DeleteKeyObject", "SQL:" & sqldelete)
            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            RecAffected = lcSQLCommand.ExecuteNonQuery()

            If RecAffected <= 0 Then
            End If

            sqldelete = "DELETE FROM  RT_AS_BUS_INTERFACE WHERE ID_RT_OBJECT = " & ID_RT_OBJECT

            lcSQLCommand.CommandText = sqldelete
            Ins2Log("DeleteKeyObject", "SQL:" & sqldelete)
            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            RecAffected = lcSQLCommand.ExecuteNonQuery()

            If RecAffected <= 0 Then
            End If

            ' Reached whatever the row counts were, as long as no statement threw.
            Return enDeleteKeyObject.enNoError

        Catch ex As Exception
            Ins2Log("DeleteKeyObject", ex.ToString)
            Return enDeleteKeyObject.enGenericError
        End Try


    End Function

#Region "Status manager"

#If False Then ' a repeat: the build takes the enum of SqlConnector.TransactionsAndEnums.vb, with the values of the callers
    Public Enum enGetReadDeviceStatus
        enNoError = 0
        enGenericError = 1
        enNoData
    End Enum
#End If

    ''' <summary>
    ''' Reads DEVICE_STATUS of the device from RT_DEVICE_STATE and assigns the integer to the Status
    ''' output. It returns enNoError only when the first row has a non-null status. It returns
    ''' enNoData when there is no row or the first row's status is null, and in those cases Status
    ''' keeps the caller's value.
    ''' </summary>
    Public Function GetReadDeviceStatus(ByVal ID_RT_DEVICE As Integer, ByRef Status As Error_History_StatusEnum) As enGetReadDeviceStatus
        Dim Command As SQLiteCommand
        Dim Adapter As SQLiteDataAdapter
        Dim FromDataBase As DataTable

        Try

            Command = New SQLiteCommand()
            Adapter = New SQLiteDataAdapter()

            Ins2Log("GetReadDeviceStatus", "========= Start procedure =========")
            Dim sqlfrase As String

            sqlfrase = "SELECT * FROM RT_DEVICE_STATE WHERE ID_RT_DEVICE=" & ID_RT_DEVICE
            Ins2Log("GetReadDeviceStatus", "SQL:" & sqlfrase)
            If lcTransactionInAction = True Then Command.Transaction = lcSQLiteTransaction

            FromDataBase = New DataTable()

            Command.CommandText = sqlfrase
            Adapter.SelectCommand = Command

            Adapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            Dim RecCnt As Integer
            RecCnt = Adapter.Fill(FromDataBase)
            Ins2Log("GetReadDeviceStatus", "Recordcount:" & RecCnt)
            ' Fill reported rows; the Rows.Count test below is a second check against an empty
            ' table.
            If RecCnt > 0 Then
                If FromDataBase.Rows.Count = 0 Then
                    Return enGetReadDeviceStatus.enNoData
                End If

                ' The loop body always returns on its first pass, so only the first row is read
                ' and a null status there gives enNoData without looking at further rows.
                For Each row_item As DataRow In FromDataBase.Rows
                    If IsDBNull(row_item.Item("DEVICE_STATUS")) Then
                        Return enGetReadDeviceStatus.enNoData
                    End If

                    Status = CType(row_item.Item("DEVICE_STATUS"), Integer)
                    Ins2Log("GetReadDeviceStatus", String.Format("Found for ID_RT_DEVICE:{0} Status:{1}", ID_RT_DEVICE, Status))
                    Return enGetReadDeviceStatus.enNoError
                Next
                ' Reachable only if the table has no rows even though Fill reported some.
                Return enGetReadDeviceStatus.enNoData
            Else
                Return enGetReadDeviceStatus.enNoData
            End If

        Catch ex As Exception
            Ins2Log("GetReadDeviceStatus", ex.ToString)
            Return enGetReadDeviceStatus.enGenericError
        End Try
    End Function

    'RT_OBJECT_STATE

#If False Then ' a repeat: the build takes the enum of SqlConnector.TransactionsAndEnums.vb, with the values of the callers
    Public Enum enGetReadKeyOStatus
        enNoError = 0
        enGenericError = 1
        enNoData
    End Enum
#End If

    ''' <summary>
    ''' Works the same way as GetReadDeviceStatus, but reads OBJECT_STATUS from RT_OBJECT_STATE,
    ''' keyed by ID_RT_OBJECT. enNoData means no row or a null status, and Status is then left
    ''' unchanged.
    ''' </summary>
    Public Function GetReadKeyOStatus(ByVal ID_RT_KeyObject As Integer, ByRef Status As Error_History_StatusEnum) As enGetReadKeyOStatus
        Dim Command As SQLiteCommand
        Dim Adapter As SQLiteDataAdapter
        Dim FromDataBase As DataTable

        Try

            Command = New SQLiteCommand()
            Adapter = New SQLiteDataAdapter()

            Ins2Log("GetReadKeyOStatus", "========= Start procedure =========")
            Dim sqlfrase As String

            sqlfrase = "SELECT * FROM RT_OBJECT_STATE WHERE ID_RT_OBJECT=" & ID_RT_KeyObject
            Ins2Log("GetReadKeyOStatus", "SQL:" & sqlfrase)
            If lcTransactionInAction = True Then Command.Transaction = lcSQLiteTransaction

            FromDataBase = New DataTable()

            Command.CommandText = sqlfrase
            Adapter.SelectCommand = Command

            Adapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            Dim RecCnt As Integer
            RecCnt = Adapter.Fill(FromDataBase)
            Ins2Log("GetReadKeyOStatus", "Recordcount:" & RecCnt)
            If RecCnt > 0 Then
                If FromDataBase.Rows.Count = 0 Then
                    Return enGetReadKeyOStatus.enNoData
                End If

                For Each row_item As DataRow In FromDataBase.Rows
                    If IsDBNull(row_item.Item("OBJECT_STATUS")) Then
                        Return enGetReadKeyOStatus.enNoData
                    End If

                    Status = CType(row_item.Item("OBJECT_STATUS"), Integer)
                    Ins2Log("GetReadKeyOStatus", String.Format("Found for ID_RT_KeyObject:{0} Status:{1}", ID_RT_KeyObject, Status))
                    Return enGetReadKeyOStatus.enNoError
                Next
                Return enGetReadKeyOStatus.enNoData
            Else
                Return enGetReadKeyOStatus.enNoData
            End If

        Catch ex As Exception
            Ins2Log("GetReadKeyOStatus", ex.ToString)
            Return enGetReadKeyOStatus.enGenericError
        End Try
    End Function

    'RT_ERROR_HISTORY
#If False Then ' a repeat: the build takes the enum of SqlConnector.TransactionsAndEnums.vb, with the values of the callers
    Public Enum enGetReadStatusLog
        enNoError = 0
        enGenericError = 1
        enNoData
    End Enum
#End If

    ''' <summary>
    ''' Type selects whether ID is matched against ID_RT_DEVICE or ID_RT_OBJECT in RT_ERROR_HISTORY.
    ''' Msg and TimeStamp come from the first row returned, and the query has no ORDER BY, so which
    ''' entry that is is not fixed by the SQL. A null message or time leaves that output as passed
    ''' in, yet the result is still enNoError.
    ''' </summary>
    Public Function GetReadStatusLog(ByVal ID As Integer, ByVal Type As Error_History_TypeEnum _
                                     , ByRef Msg As String, ByRef TimeStamp As Long) As enGetReadStatusLog
        Dim Command As SQLiteCommand
        Dim Adapter As SQLiteDataAdapter
        Dim FromDataBase As DataTable

        Try
            Command = New SQLiteCommand()
            Adapter = New SQLiteDataAdapter()

            Ins2Log("GetReadStatusLog", "========= Start procedure =========")
            Dim sqlfrase As String

            ' Any Type other than device or object returns enNoData before a query is built.
            Select Case Type
                Case Error_History_TypeEnum.enDevice
                    sqlfrase = "SELECT * FROM RT_ERROR_HISTORY WHERE ID_RT_DEVICE=" & ID
                Case Error_History_TypeEnum.enOBJECT
                    sqlfrase = "SELECT * FROM RT_ERROR_HISTORY WHERE ID_RT_OBJECT=" & ID
                Case Else
                    Return enGetReadStatusLog.enNoData
            End Select
            Ins2Log("GetReadStatusLog", "SQL:" & sqlfrase)
            If lcTransactionInAction = True Then Command.Transaction = lcSQLiteTransaction

            FromDataBase = New DataTable()

            Command.CommandText = sqlfrase
            Adapter.SelectCommand = Command

            Adapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            Dim RecCnt As Integer
            RecCnt = Adapter.Fill(FromDataBase)
            Ins2Log("GetReadStatusLog", "Recordcount:" & RecCnt)
            If RecCnt > 0 Then
                If FromDataBase.Rows.Count = 0 Then
                    Return enGetReadStatusLog.enNoData
                End If

                ' As in the status readers, the loop returns on its first row.
                For Each row_item As DataRow In FromDataBase.Rows
                    If IsDBNull(row_item.Item("ERROR_MSG")) Then
                    Else
                        Msg = row_item.Item("ERROR_MSG")
                    End If

                    If IsDBNull(row_item.Item("DATE_TIME")) Then
                        ' sono obbligatori comunque questi campi, quindi sicuramente NON 0
                    Else
                        ' DATE_TIME is read back into a Long, matching the Int64 that
                        ' SetUpdateStatus stores.
                        TimeStamp = row_item.Item("DATE_TIME")
                    End If

                    Ins2Log("GetReadKeyOStatus", String.Format("Found for ID:{0} Type:{1} Msg:{2} TimeStamp:{3}", ID, Type.ToString(), Msg, TimeStamp))
                    Return enGetReadStatusLog.enNoError
                Next
                Return enGetReadStatusLog.enNoData
            Else
                Return enGetReadStatusLog.enNoData
            End If


        Catch ex As Exception
            Ins2Log("GetReadStatusLog", ex.ToString)
            Return enGetReadStatusLog.enGenericError
        End Try
    End Function

#If False Then ' a repeat: the build takes the enum of SqlConnector.TransactionsAndEnums.vb, with the values of the callers
    Public Enum enGetListStatusLog
        enNoError = 0
        enGenericError = 1
        enNoData
    End Enum
#End If

    ''' <summary>
    ''' Loads the whole of RT_ERROR_HISTORY in ascending DATE_TIME order into a table named
    ''' RT_ERROR_HISTORY inside a new DataSet.
    ''' </summary>
    Public Function GetListStatusLog(ByRef DS_out As DataSet) As enGetListStatusLog
        Dim Command As SQLiteCommand
        Dim Adapter As SQLiteDataAdapter
        Dim FromDataBase As DataTable

        Try

            Command = New SQLiteCommand()
            Adapter = New SQLiteDataAdapter()

            Ins2Log("GetListStatusLog", "========= Start procedure =========")
            Dim sqlfrase As String

            sqlfrase = "SELECT * FROM RT_ERROR_HISTORY ORDER BY DATE_TIME"
            ' DS_out is replaced before the query runs. On enNoData or a later error, the caller
            ' therefore gets an empty DataSet with no tables, not its original object.
            DS_out = New DataSet
            Ins2Log("GetListStatusLog", "SQL:" & sqlfrase)
            If lcTransactionInAction = True Then Command.Transaction = lcSQLiteTransaction

            FromDataBase = New DataTable("RT_ERROR_HISTORY")

            Command.CommandText = sqlfrase
            Adapter.SelectCommand = Command

            Adapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            Dim RecCnt As Integer
            RecCnt = Adapter.Fill(FromDataBase)
            Ins2Log("GetListStatusLog", "Recordcount:" & RecCnt)
            If RecCnt > 0 Then

                ' The table is added only when rows exist, so a caller should check for enNoError
                ' before reading DS_out.Tables(0).
                DS_out.Tables.Add(FromDataBase)
                Return enGetListStatusLog.enNoError


            Else
                Return enGetListStatusLog.enNoData
            End If

        Catch ex As Exception
            Ins2Log("GetListStatusLog", ex.ToString)
            Return enGetListStatusLog.enGenericError
        End Try


    End Function

#If False Then ' a repeat: the build takes the enum of SqlConnector.TransactionsAndEnums.vb, with the values of the callers
    Public Enum enSetUpdateStatus
        enNoError = 0
        enDbCommandError = 1
        enDbDataError = 2
        enGenericError = 3
        enNoData
    End Enum
#End If

#Region "SetUpdateStatus + input parameters"

    ''' <summary>
    ''' Convenience overload that passes OnlyErrorHystory as False, so the current status row is
    ''' updated as well as the history.
    ''' </summary>
    Public Function SetUpdateStatus(ByVal ID As Integer, ByVal Type As Error_History_TypeEnum, ByVal Status As Integer _
                                    , ByVal MSG As String, ByVal TimeStamp As System.Int64) As enSetUpdateStatus


        Return SetUpdateStatus(ID, Type, Status, MSG, TimeStamp, False)
    End Function

    ''' <summary>
    ''' Appends a row to RT_ERROR_HISTORY, then, unless OnlyErrorHystory is True, writes Status into
    ''' the current state table. If the UPDATE matches nothing, a row is inserted instead. Example:
    ''' Type enDevice, ID 12, Status 3 inserts history (new id, 0, 12, TimeStamp, MSG), then runs
    ''' UPDATE RT_DEVICE_STATE SET DEVICE_STATUS = 3 WHERE ID_RT_DEVICE = 12. If no row for 12
    ''' exists, it inserts (12, 3). Status itself is not stored in the history row.
    ''' </summary>
    Public Function SetUpdateStatus(ByVal ID As Integer, ByVal Type As Error_History_TypeEnum, ByVal Status As Integer _
                                    , ByVal MSG As String, ByVal TimeStamp As System.Int64, ByVal OnlyErrorHystory As Boolean) As enSetUpdateStatus
        Try

            Dim ID_RT_OBJECT As Integer = 0
            Dim ID_RT_DEVICE As Integer = 0
            Dim ID_RT_ERROR As Integer

            ' The id goes into the column for its kind, and the other column is written as 0.
            Select Case Type
                Case Error_History_TypeEnum.enDevice
                    ID_RT_OBJECT = 0
                    ID_RT_DEVICE = ID
                Case Error_History_TypeEnum.enOBJECT
                    ID_RT_OBJECT = ID
                    ID_RT_DEVICE = 0
                Case Else
                    Return enSetUpdateStatus.enNoData
            End Select

            ' A False from GetNewIndex ends the call with enNoData before anything is written.
            If GetNewIndex("RT_ERROR_HISTORY", "ID_RT_ERROR", ID_RT_ERROR) = False Then Return enSetUpdateStatus.enNoData

            Dim lcSQLCommand As New SQLiteCommand()
            ' All statements of this call share the transaction, so the history row and the status
            ' change can be committed or rolled back together by the caller.
            If lcTransactionInAction = True Then lcSQLCommand.Transaction = lcSQLiteTransaction

            Dim sqlfrase As String

            Dim RecAffected As Integer


            ' inserisco il nuovo occorrenza sullo STORICO
            sqlfrase = "INSERT INTO RT_ERROR_HISTORY " & _
                        "(ID_RT_ERROR,ID_RT_OBJECT,ID_RT_DEVICE,DATE_TIME,ERROR_MSG) " & _
                        "VALUES(@ID_RT_ERROR,@ID_RT_OBJECT,@ID_RT_DEVICE,@DATE_TIME,@ERROR_MSG)"
            lcSQLCommand.CommandText = sqlfrase
            Ins2Log("SetUpdateStatus", "SQL:" & sqlfrase)
            lcSQLCommand.Parameters.AddWithValue("@ID_RT_ERROR", ID_RT_ERROR)
            lcSQLCommand.Parameters.AddWithValue("@ID_RT_OBJECT", ID_RT_OBJECT)
            lcSQLCommand.Parameters.AddWithValue("@ID_RT_DEVICE", ID_RT_DEVICE)
            lcSQLCommand.Parameters.AddWithValue("@DATE_TIME", TimeStamp)
            lcSQLCommand.Parameters.AddWithValue("@ERROR_MSG", MSG)


            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            RecAffected = lcSQLCommand.ExecuteNonQuery

            ' The status table is touched only after the history insert affected a row.
            If RecAffected > 0 Then

                If OnlyErrorHystory = False Then
                    ' procedo a modificare lo stato del DEVICE
                    Select Case Type
                        Case Error_History_TypeEnum.enDevice
                            ' The same command is reused, still carrying the history parameters.
                            ' The device id is written into the text, and the status is bound as
                            ' @DEVICE_STATUS.
                            sqlfrase = "UPDATE RT_DEVICE_STATE SET DEVICE_STATUS = @DEVICE_STATUS WHERE ID_RT_DEVICE=" & ID_RT_DEVICE
                            lcSQLCommand.CommandText = sqlfrase
                            Ins2Log("SetUpdateStatus", "SQL:" & sqlfrase)
                            lcSQLCommand.Parameters.AddWithValue("@DEVICE_STATUS", Status)
                            lcSQLCommand.Connection = lcSQLiteConnectionPrj
                            RecAffected = lcSQLCommand.ExecuteNonQuery
                            If RecAffected > 0 Then
                                Ins2Log("SetNewSystem", "Procedure Ok")
                                Return enSetUpdateStatus.enNoError
                            Else
                                ' provo a inserire la riga, forse non ho il consensus del DB
                                sqlfrase = "INSERT INTO RT_DEVICE_STATE " & _
                                            "(ID_RT_DEVICE,DEVICE_STATUS) " & _
                                            "VALUES(@ID_RT_DEVICE,@DEVICE_STATUS)"
                                ' An UPDATE that matched no row means the device has no state row
                                ' yet. This insert creates it with the same status, so later calls
                                ' for the device take the UPDATE path.
                                lcSQLCommand.CommandText = sqlfrase
                                Ins2Log("SetUpdateStatus", "SQL:" & sqlfrase)
                                lcSQLCommand.Parameters.AddWithValue("@ID_RT_DEVICE", ID_RT_DEVICE)
                                lcSQLCommand.Parameters.AddWithValue("@DEVICE_STATUS", Status)

                                RecAffected = lcSQLCommand.ExecuteNonQuery
                                If RecAffected > 0 Then
                                    Ins2Log("SetNewSystem", "Procedure Ok")
                                    Return enSetUpdateStatus.enNoError
                                Else
                                    ' enNoData here means the history row was already written but
                                    ' the status could not be stored.
                                    Return enSetUpdateStatus.enNoData
                                End If
                            End If

                        Case Error_History_TypeEnum.enOBJECT
                            ' Same update-then-insert sequence as the device branch, applied to
                            ' RT_OBJECT_STATE and OBJECT_STATUS.
                            sqlfrase = "UPDATE RT_OBJECT_STATE SET OBJECT_STATUS  = @OBJECT_STATUS WHERE ID_RT_OBJECT=" & ID_RT_OBJECT
                            lcSQLCommand.CommandText = sqlfrase
                            Ins2Log("SetUpdateStatus", "SQL:" & sqlfrase)
                            lcSQLCommand.Parameters.AddWithValue("@OBJECT_STATUS", Status)
                            lcSQLCommand.Connection = lcSQLiteConnectionPrj
                            RecAffected = lcSQLCommand.ExecuteNonQuery
                            If RecAffected > 0 Then
                                Ins2Log("SetNewSystem", "Procedure Ok")
                                Return enSetUpdateStatus.enNoError
                            Else
                                ' provo a inserire la riga, forse non ho il consensus del DB
                                sqlfrase = "INSERT INTO RT_OBJECT_STATE " & _
                                            "(ID_RT_OBJECT,OBJECT_STATUS) " & _
                                            "VALUES(@ID_RT_OBJECT,@OBJECT_STATUS)"
                                ' Creates the missing object state row, so later calls for this
                                ' object succeed on the UPDATE.
                                lcSQLCommand.CommandText = sqlfrase
                                Ins2Log("SetUpdateStatus", "SQL:" & sqlfrase)
                                lcSQLCommand.Parameters.AddWithValue("@ID_RT_OBJECT", ID_RT_OBJECT)
                                lcSQLCommand.Parameters.AddWithValue("@OBJECT_STATUS", Status)

                                RecAffected = lcSQLCommand.ExecuteNonQuery
                                If RecAffected > 0 Then
                                    Ins2Log("SetNewSystem", "Procedure Ok")
                                    Return enSetUpdateStatus.enNoError
                                Else
                                    Return enSetUpdateStatus.enNoData
                                End If
                            End If
                        Case Else
                            Return enSetUpdateStatus.enNoData
                    End Select

                Else
                    ' With OnlyErrorHystory True, only the history row is written and the state
                    ' tables are left as they were.
                    Ins2Log("SetNewSystem", "Procedure Ok")
                    Return enSetUpdateStatus.enNoError
                End If

            Else
                ' The history insert affected no row, so the status tables are not touched either.
                Return enSetUpdateStatus.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("GetReadStatusLog", ex.ToString)
            Return enSetUpdateStatus.enGenericError
        End Try


    End Function
#End Region

#End Region

    ''' <summary>
    ''' Inserts one RT_AS_BUS_INTERFACE row that ties the object and its KEY_OBJECT to the input bus
    ''' ID_BUS_IN. It returns True only when the insert affected a row. DeleteKeyObject removes
    ''' these rows by ID_RT_OBJECT.
    ''' </summary>
    Public Function PreloadRT_AS_BUS_INTERFACE(ByVal ID_RT_OBJECT As Integer, ByVal KEY_OBJECT As Integer, ByVal ID_BUS_IN As Integer) As Boolean
        Try

            Ins2Log("PreloadRT_AS_BUS_INTERFACE", "========= Start procedure =========")

            Dim lcSQLCommand As New SQLiteCommand()
            If lcTransactionInAction Then lcSQLCommand.Transaction = lcSQLiteTransaction

            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            Dim RecAffected As Integer
            Dim sqlfrase As String
            sqlfrase = "INSERT INTO [RT_AS_BUS_INTERFACE] ([ID_RT_OBJECT], [KEY_OBJECT], [ID_BUS_IN],[ID_BUS_OUT]) " & _
                        "VALUES (@ID_RT_OBJECT, @KEY_OBJECT, @ID_BUS_IN,@ID_BUS_OUT)"

            lcSQLCommand.CommandText = sqlfrase
            Ins2Log("InsertRT_Object_In_Struct", "SQL:" & sqlfrase)
            lcSQLCommand.Parameters.AddWithValue("@ID_RT_OBJECT", ID_RT_OBJECT)
            lcSQLCommand.Parameters.AddWithValue("@KEY_OBJECT", KEY_OBJECT)
            lcSQLCommand.Parameters.AddWithValue("@ID_BUS_IN", ID_BUS_IN)
            ' ID_BUS_OUT is always inserted as 0; this method never sets an output bus.
            lcSQLCommand.Parameters.AddWithValue("@ID_BUS_OUT", 0)

            RecAffected = lcSQLCommand.ExecuteNonQuery()

            If RecAffected <= 0 Then
                Return False
            Else
                Ins2Log("PreloadRT_AS_BUS_INTERFACE", "Procedure Ok")
            End If
            Return True
        Catch ex As Exception
            Ins2Log("PreloadRT_AS_BUS_INTERFACE", ex.ToString)
            ' Errors, such as a constraint failure on the insert, are logged and reported as
            ' False, the same result as an insert that affected no row.
            Return False
        End Try
    End Function

#End Region

End Class
