' Reads rows from the project's SQLite database into DataSets, inserts rows into the revision
' history table, controls one shared project transaction, logs activity, and declares the
' result-code enums of SqlConnector. Each query method builds its own command and adapter, points
' it at lcSQLiteConnectionPrj, and fills a single named DataTable returned through the ByRef
' DataSet. When lcTransactionInAction is True, the method first attaches lcSQLiteTransaction to
' that command. BeginTransaction4Project sets both of those fields, and CommitTransaction4Project
' or RollbackTransaction4Project clears the flag, so begin must come before commit or rollback.
' Every public method catches its own exceptions, logs them through Ins2Log and returns False, so
' callers detect failure only from the Boolean.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports CalraVia.Common
Imports CalraVia.Core
Imports CalraVia.Magrathea.LibConstants
Imports CalraVia.Magrathea.LibDatabase
Imports ObjectsPort = CalraVia.Core
Imports System.Data.SQLite
Imports System.Collections.Generic
Imports CalraVia.Core.LibBTSystemTypes

#End Region

Partial Public Class SqlConnector

#Region " Enumerators "


#End Region


#Region " Class "


#End Region


#Region " Private Methods "

#End Region

#Region " Public Methods "


    ''' <summary>
    ''' Lists collection boxes by reaching them through devices: each RT_DEVICE is joined to its
    ''' RT_BUS on both ID_BUS and ID_APARTMENT, then to RT_COLLECTION_BOX on ID_BOX, keeping only
    ''' buses in the chosen level band. The query has no DISTINCT, so a box appears once per
    ''' matching device. An empty result still returns True, with an empty "GETBOX" table, so
    ''' callers must check the row count themselves.
    ''' </summary>
    Public Function GetBox(ByVal WhichType As enXMLType, ByRef DS_out As DataSet) As Boolean
        Const CLASSNAME As String = "GetBox"
        Try
            Dim lcSQLCommand As New SQLiteCommand
            Dim lcSQLDA As New SQLiteDataAdapter
            Dim NumRecord As Integer

            Dim strSQL As String
            Dim W_CLause As String = ""
            Ins2Log(CLASSNAME, "========= Start procedure =========")

            ' Only XML_L3 (value 1, also named Livello3, IsL3, XML25 and others) gives "LEVEL
            ' >=3". Every other value gives "LEVEL <=2", which includes XML_L2, xmlcache and any
            ' undefined integer cast to the enum.
            If WhichType = enXMLType.XML_L3 Then
                W_CLause = "RT_BUS.LEVEL >=3"
            Else
                W_CLause = "RT_BUS.LEVEL <=2"
            End If
     
            strSQL = _
            "SELECT RT_COLLECTION_BOX.ID_BOX, RT_COLLECTION_BOX.BOX_TYPE, " & _
            "RT_COLLECTION_BOX.BOX_TYPE_DESCR," & _
            "RT_COLLECTION_BOX.ID_ROOM, RT_BUS.LEVEL FROM " & _
            "(RT_DEVICE INNER JOIN RT_BUS ON (RT_DEVICE.ID_BUS = RT_BUS.ID_BUS) AND " & _
            "(RT_DEVICE.ID_APARTMENT = RT_BUS.ID_APARTMENT)) INNER JOIN " & _
            "RT_COLLECTION_BOX ON RT_DEVICE.ID_BOX = RT_COLLECTION_BOX.ID_BOX" & _
            " WHERE " & W_CLause

            Ins2Log(CLASSNAME, "SQL:" & strSQL)

            ' With an open transaction attached, the read sees rows written earlier in that same
            ' uncommitted transaction. The flag is the only test made here, so it must match the
            ' real state of lcSQLiteTransaction.
            If lcTransactionInAction = True Then
                lcSQLCommand.Transaction = lcSQLiteTransaction
            End If
            ' DS_out is replaced before the fill. If Fill throws, the caller gets an empty DataSet
            ' with no table, together with False.
            DS_out = New DataSet
            Dim DT As New DataTable
            DT.TableName = "GETBOX"
            lcSQLCommand.CommandText = strSQL
            lcSQLDA.SelectCommand = lcSQLCommand
            lcSQLDA.SelectCommand.Connection = lcSQLiteConnectionPrj
            ' DbDataAdapter.Fill returns the number of rows added to DT. If the connection is
            ' closed, Fill opens it and then restores its earlier state.
            NumRecord = lcSQLDA.Fill(DT)
            DS_out.Tables.Add(DT)
            ' This log line and the one in the Catch use the routine name "GETBOX", while the
            ' start and SQL lines use CLASSNAME. Log searches should cover both spellings.
            Ins2Log("GETBOX", "Recordcount:" & NumRecord)
            Return True
        Catch ex As Exception
            Ins2Log("GETBOX", ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns every column of RT_DEVICE for devices whose bus falls in the chosen level band,
    ''' using the same level rule as GetBox. The join here matches on ID_BUS alone. A device row
    ''' therefore appears once for each RT_BUS row carrying its ID_BUS, whatever that row's
    ''' ID_APARTMENT is.
    ''' </summary>
    Public Function GetITEMSbyLevlBus(ByVal WhichType As enXMLType, ByRef DS_out As DataSet) As Boolean
        Const CLASSNAME As String = "GetITEMSbyLevlBus"
        Try
            Dim lcSQLCommand As New SQLiteCommand
            Dim lcSQLDA As New SQLiteDataAdapter
            Dim NumRecord As Integer

            Dim strSQL As String
            Dim W_CLause As String = ""
            Ins2Log(CLASSNAME, "========= Start procedure =========")

            If WhichType = enXMLType.XML_L3 Then
                W_CLause = "RT_BUS.LEVEL >=3"
            Else
                W_CLause = "RT_BUS.LEVEL <=2"
            End If
            ' RT_DEVICE.* keeps the output columns limited to RT_DEVICE, even though RT_BUS takes
            ' part in the join and the filter.
            strSQL = _
            "SELECT RT_DEVICE.* FROM RT_DEVICE INNER JOIN RT_BUS ON (RT_DEVICE.ID_BUS = RT_BUS.ID_BUS) " & _
            " WHERE " & W_CLause
            Ins2Log(CLASSNAME, "SQL:" & strSQL)

            If lcTransactionInAction = True Then
                lcSQLCommand.Transaction = lcSQLiteTransaction
            End If
            DS_out = New DataSet
            Dim DT As New DataTable
            DT.TableName = "GETITEMSBYLEVLBUS"
            lcSQLCommand.CommandText = strSQL
            lcSQLDA.SelectCommand = lcSQLCommand
            lcSQLDA.SelectCommand.Connection = lcSQLiteConnectionPrj
            NumRecord = lcSQLDA.Fill(DT)
            DS_out.Tables.Add(DT)
            Ins2Log(CLASSNAME, "Recordcount:" & NumRecord)
            Return True
        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the key objects linked to one device. Rows of RT_AS_KO_DEVICE for that device are each
    ''' matched to an RT_OBJECT on both ID_COLLECTION and ID_RT_OBJECT, which adds SLOT and
    ''' KEY_OBJECT, and the results are sorted by SLOT. An association with no matching RT_OBJECT is
    ''' dropped by the inner join.
    ''' </summary>
    Public Function GetKObyID_RT_DEVICE(ByVal ID_RT_DEVICE As Integer, ByRef DS_out As DataSet) As Boolean
        Const CLASSNAME As String = "GetKObyID_RT_DEVICE"
        Try
            Dim lcSQLCommand As New SQLiteCommand
            Dim lcSQLDA As New SQLiteDataAdapter
            Dim NumRecord As Integer

            Dim strSQL As String
            Dim W_CLause As String = ""
            Ins2Log(CLASSNAME, "========= Start procedure =========")

            ' The Integer id is concatenated as plain digits. For example, ID_RT_DEVICE = 17
            ' produces "Where (((RT_AS_KO_DEVICE.ID_RT_DEVICE) = 17)) ORDER BY RT_OBJECT.SLOT;".
            strSQL = _
            "SELECT RT_AS_KO_DEVICE.ID_RT_DEVICE, RT_AS_KO_DEVICE.ID_APARTMENT, " & _
            "RT_AS_KO_DEVICE.ID_BUS, RT_AS_KO_DEVICE.ID_SYSTEM, " & _
            "RT_AS_KO_DEVICE.ID_COLLECTION, RT_AS_KO_DEVICE.ID_RT_OBJECT, " & _
            "RT_OBJECT.SLOT,RT_OBJECT.KEY_OBJECT " & _
            "FROM RT_AS_KO_DEVICE INNER JOIN RT_OBJECT " & _
            "ON (RT_AS_KO_DEVICE.ID_COLLECTION = RT_OBJECT.ID_COLLECTION) " & _
            " AND (RT_AS_KO_DEVICE.ID_RT_OBJECT = RT_OBJECT.ID_RT_OBJECT) " & _
            "Where (((RT_AS_KO_DEVICE.ID_RT_DEVICE) = " & ID_RT_DEVICE & ")) " & _
            "ORDER BY RT_OBJECT.SLOT;"

            Ins2Log(CLASSNAME, "SQL:" & strSQL)

            If lcTransactionInAction = True Then
                lcSQLCommand.Transaction = lcSQLiteTransaction
            End If
            DS_out = New DataSet
            Dim DT As New DataTable
            ' The table takes the same name as in GetITEMSbyLevlBus. Callers must read it as
            ' "GETITEMSBYLEVLBUS" or as Tables(0).
            DT.TableName = "GETITEMSBYLEVLBUS"
            lcSQLCommand.CommandText = strSQL
            lcSQLDA.SelectCommand = lcSQLCommand
            lcSQLDA.SelectCommand.Connection = lcSQLiteConnectionPrj
            NumRecord = lcSQLDA.Fill(DT)
            DS_out.Tables.Add(DT)
            Ins2Log(CLASSNAME, "Recordcount:" & NumRecord)
            Return True
        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns all RT_DEVICE_CONF rows of one device, sorted by PROGRESSIVE, in a table named
    ''' "GETCONFBYIR_RT_DEVICE". A device with no configuration rows still returns True with an
    ''' empty table.
    ''' </summary>
    Public Function GetConfbyIR_RT_DEVICE(ByVal ID_RT_DEVICE As Integer, ByRef DS_out As DataSet) As Boolean
        Const CLASSNAME As String = "GetConfbyIR_RT_DEVICE"
        Try
            Dim lcSQLCommand As New SQLiteCommand
            Dim lcSQLDA As New SQLiteDataAdapter
            Dim NumRecord As Integer

            Dim strSQL As String
            Ins2Log(CLASSNAME, "========= Start procedure =========")
            ' As in GetKObyID_RT_DEVICE, the Integer id is concatenated into the text. For
            ' example, 5 produces "WHERE ID_RT_DEVICE=5 ORDER BY PROGRESSIVE".
            strSQL = _
           "SELECT * FROM RT_DEVICE_CONF " & _
             "WHERE ID_RT_DEVICE=" & ID_RT_DEVICE & " " & _
             "ORDER BY PROGRESSIVE"

            ' The SQL text is logged under the routine name "GetConfbyIR_RT_OBJECT", not
            ' CLASSNAME.
            Ins2Log("GetConfbyIR_RT_OBJECT", "SQL:" & strSQL)

            If lcTransactionInAction = True Then
                lcSQLCommand.Transaction = lcSQLiteTransaction
            End If
            DS_out = New DataSet
            Dim DT As New DataTable
            DT.TableName = "GETCONFBYIR_RT_DEVICE"
            lcSQLCommand.CommandText = strSQL
            lcSQLDA.SelectCommand = lcSQLCommand
            lcSQLDA.SelectCommand.Connection = lcSQLiteConnectionPrj
            NumRecord = lcSQLDA.Fill(DT)
            DS_out.Tables.Add(DT)
            Ins2Log(CLASSNAME, "Recordcount:" & NumRecord)
            Return True
        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one RT_XML_DATA row from Dict. Dict must contain all nine keys used below; a missing
    ''' key raises KeyNotFoundException, which is caught and yields False. Values are bound as
    ''' parameters, so their content never becomes part of the SQL text. Dict is passed ByRef but is
    ''' only read here.
    ''' </summary>
    Public Function SetRevision_History(ByRef Dict As Dictionary(Of String, Object)) As Boolean
        Const CLASSNAME As String = "SetRevision_History"
        Try
            Dim Rif As Integer
            Dim strSQL As String

            Ins2Log(CLASSNAME, "========= Start procedure =========")

            Dim lcSQLCommand As New SQLiteCommand
            ' The transaction is attached before any parameters are added. This makes the insert
            ' part of an open project transaction, so a later RollbackTransaction4Project undoes
            ' it.
            If lcTransactionInAction = True Then
                lcSQLCommand.Transaction = lcSQLiteTransaction
            End If


            'PREPARE QUERY
            strSQL = _
                "INSERT INTO [RT_XML_DATA] " & _
                "([revision_counter], [signature], [app_name], [xml_vmaj], [xml_vmin], [xml_rev], [type], [date], [validate]) " & _
                "VALUES (@revision_counter, @signature, @app_name, @xml_vmaj, @xml_vmin, @xml_rev, @type, @date, @validate)"

            'Filling queary parameters
            lcSQLCommand.CommandText = strSQL
            Ins2Log(CLASSNAME, "SQL:" & strSQL)

            ' Parameter names must match the @ placeholders in strSQL exactly. Each value goes in
            ' as the dictionary's Object, so its stored type follows whatever the caller put
            ' there.
            lcSQLCommand.Parameters.AddWithValue("@revision_counter", Dict("revision_counter"))
            lcSQLCommand.Parameters.AddWithValue("@signature", Dict("signature"))
            lcSQLCommand.Parameters.AddWithValue("@app_name", Dict("app_name"))
            lcSQLCommand.Parameters.AddWithValue("@xml_vmaj", Dict("xml_vmaj"))
            lcSQLCommand.Parameters.AddWithValue("@xml_vmin", Dict("xml_vmin"))
            lcSQLCommand.Parameters.AddWithValue("@xml_rev", Dict("xml_rev"))
            lcSQLCommand.Parameters.AddWithValue("@type", Dict("type"))
            lcSQLCommand.Parameters.AddWithValue("@date", Dict("date"))
            lcSQLCommand.Parameters.AddWithValue("@validate", Dict("validate"))
            ' ExecuteNonQuery does not open the connection itself, unlike the adapter Fill used by
            ' the readers. A closed lcSQLiteConnectionPrj makes the insert throw, and the method
            ' returns False.
            lcSQLCommand.Connection = lcSQLiteConnectionPrj

            ' Rif is the number of affected rows. A successful single-row insert gives 1, and 0
            ' falls through to Return False without a log line.
            Rif = lcSQLCommand.ExecuteNonQuery()

            If Rif > 0 Then
                Ins2Log(CLASSNAME, "Procedure Ok")
                Return True
            End If
            Return False
        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a ReadCommitted transaction on the project connection and stores it in the shared
    ''' field that every command in this file checks. Commit or rollback must follow to release it.
    ''' </summary>
    Public Function BeginTransaction4Project() As Boolean
        Const CLASSNAME As String = "BeginTransaction4Project"
        Try
            Ins2Log(CLASSNAME, "========= Start procedure =========")
            ' The flag is set only after BeginTransaction returns. If beginning fails,
            ' lcTransactionInAction keeps its earlier value and the method returns False.
            lcSQLiteTransaction = lcSQLiteConnectionPrj.BeginTransaction(IsolationLevel.ReadCommitted)
            Ins2Log(CLASSNAME, "TransactionInAction = True")
            lcTransactionInAction = True
            Return True
        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Commits the stored transaction and clears the flag. If no transaction was ever begun,
    ''' lcSQLiteTransaction is Nothing, so the call throws, is caught, and returns False with the
    ''' flag unchanged.
    ''' </summary>
    Public Function CommitTransaction4Project() As Boolean
        Const CLASSNAME As String = "CommitTransaction4Project"
        Try
            Ins2Log(CLASSNAME, "========= Start procedure =========")
            lcSQLiteTransaction.Commit()
            Ins2Log(CLASSNAME, "TransactionInAction = False")
            ' This line runs only after Commit succeeds. If Commit throws, lcTransactionInAction
            ' stays True and later commands in this file keep attaching lcSQLiteTransaction.
            lcTransactionInAction = False
            Return True
        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rolls back the stored transaction, discarding every write made through commands that had it
    ''' attached, and then clears the flag. A failure returns False and leaves the flag True, as in
    ''' CommitTransaction4Project.
    ''' </summary>
    Public Function RollbackTransaction4Project() As Boolean
        Const CLASSNAME As String = "RollbackTransaction4Project"
        Try
            Ins2Log(CLASSNAME, "========= Start procedure =========")
            lcSQLiteTransaction.Rollback()
            Ins2Log(CLASSNAME, "TransactionInAction = False")
            lcTransactionInAction = False
            Return True
        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function

#End Region

#Region " Properties "

#End Region

#Region " Shared Methods "

#End Region

#Region "PRIVATE Methods "
    ''' <summary>
    ''' Creates the logger only when _Logging is nonzero. It passes the executing assembly's name,
    ''' its major, minor and revision version numbers, and _PathLogging. Any exception is swallowed,
    ''' which leaves lcLogger Nothing, so Ins2Log then writes nothing.
    ''' </summary>
    Private Sub initLogging()
        Try
            If _Logging <> 0 Then
                lcLogger = New BtLogger(Reflection.Assembly.GetExecutingAssembly.GetName.Name, _
                                           Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major, _
                                           Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor, _
                                           Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision, _PathLogging)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes one entry made of the routine name and the text. It needs logging enabled and a
    ''' logger already created by initLogging, and it calls StartLog before every AppendSLL. The
    ''' empty Catch means a logging failure never propagates into the calling method.
    ''' </summary>
    Private Sub Ins2Log(ByVal SW_Routine As String, ByVal Info As String)
        Try
            If _Logging <> 0 Then
                If Not lcLogger Is Nothing Then
                    lcLogger.StartLog()
                    lcLogger.AppendSLL(SW_Routine, Info)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

#Region "Private Methods "
    ''' <summary>
    ''' Computes the next key for a table as MAX(FieldIn) + 1. For example, TableIn "RT_BUS" and
    ''' FieldIn "ID_BUS" give "SELECT MAX(ID_BUS) AS MYMAX FROM RT_BUS", and existing ids 3, 7 and 5
    ''' give NewIndex 8. Both names are concatenated as raw identifiers, so they must be valid table
    ''' and column names. On failure the method returns False and leaves NewIndex as the caller
    ''' passed it.
    ''' </summary>
    Private Function GetNewIndex(ByVal TableIn As String, ByVal FieldIn As String, ByRef NewIndex As Integer) As Boolean
        Const CLASSNAME As String = "GetNewIndex"
        Try
            Ins2Log(CLASSNAME, "========= Start procedure =========")
            Dim strSQL As String
            Dim lcSQLCommand As New SQLiteCommand
            Dim lcSQLDA As New SQLiteDataAdapter
            Dim myTableRow As DataRow
            Dim myTable As New DataTable
            Dim NumRecord As Integer
            strSQL = "SELECT MAX(" & FieldIn & ") AS MYMAX FROM " & TableIn
            Ins2Log(CLASSNAME, String.Format("For table:{0} Field{1}", TableIn, FieldIn))
            lcSQLCommand.CommandText = strSQL
            lcSQLDA.SelectCommand = lcSQLCommand
            lcSQLDA.SelectCommand.Connection = lcSQLiteConnectionPrj
            NumRecord = lcSQLDA.Fill(myTable)
            ' An aggregate SELECT without GROUP BY yields exactly one row, even on an empty table.
            ' In normal use NumRecord is 1, and the two Else branches that set 1 cover only an
            ' unexpected empty result.
            If NumRecord > 0 Then
                Ins2Log(CLASSNAME, "Recordcount:" & NumRecord)
                If myTable.Rows.Count > 0 Then
                    For Each myTableRow In myTable.Rows
                        ' On an empty table, or when every value is NULL, MAX returns NULL, which
                        ' arrives as DBNull. The index then starts at 1.
                        If Not (IsDBNull(myTableRow("MYMAX"))) Then
                            ' MYMAX arrives as Object and is late-bound into an Integer. A maximum
                            ' of Integer.MaxValue or more makes the conversion throw, and the
                            ' method returns False.
                            NewIndex = myTableRow("MYMAX") + 1
                        Else
                            NewIndex = 1
                        End If
                        ' Only the first row is read, which is the single row that the aggregate
                        ' produces.
                        Exit For
                    Next
                Else
                    NewIndex = 1
                End If
            Else
                NewIndex = 1
            End If
            Ins2Log(CLASSNAME, "NewIndex:" & NewIndex)
            Return True

        Catch ex As Exception
            Ins2Log(CLASSNAME, ex.ToString)
            Return False
        End Try
    End Function


#End Region
#End Region


#Region " Enumerators "
    ''' <summary>
    ''' All the result enums follow one scheme: 0 means no error, -1 a generic error, -2 no data, -3
    ''' a dictionary error and -4 a database data error. Some enums omit -3. Callers should compare
    ''' against named members, because the same numbers recur across types.
    ''' </summary>
    Public Enum enResultSetNewProject
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
    Public Enum enResultGetProjectData
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enResultSetNewBus
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        ''' <summary>
        ''' RecordModified, NewValidRecord and OK all equal enNoError (0). A caller cannot tell
        ''' these outcomes apart by value.
        ''' </summary>
        RecordModified = enNoError
        NewValidRecord = enNoError
        OK = enNoError
    End Enum
    Public Enum enResultSetNewSystem
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
    Public Enum enResultUpdateDevice
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
    Public Enum enResultSetNewBox
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
    Public Enum enResultSetNewRoom
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enResultUpdateBus
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enResultUpdateBox
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
    Public Enum enResultUpdateRoom
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enResultGetCatalogueDeviceGeneralData
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        ''' <summary>
        ''' Ok and Result are both 0 and NoData is -2. These aliases therefore equal enNoError and
        ''' enNoData in any comparison.
        ''' </summary>
        Ok = enNoError
        Result = enNoError
        NoData = enNoData
    End Enum

    ''' <summary>
    ''' Has no -3 member. NoError and Success are both aliases of 0.
    ''' </summary>
    Public Enum enResultGetConditionbyID_ITEM
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
        NoError = enNoError
        Success = enNoError
    End Enum
    Public Enum enResultGetCONF_SYMBOL_REFbyKey_System
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
        ''' <summary>
        ''' enItemNotFound shares -2 with enNoData, so "not found" and "no data" are the same
        ''' result.
        ''' </summary>
        enItemNotFound = enNoData
    End Enum

    Public Enum enResultListCollection
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
        ''' <summary>
        ''' EndProcessOk is 0, the same as enNoError.
        ''' </summary>
        EndProcessOk = enNoError
    End Enum
#End Region

#Region " Enumerators "
    ''' <summary>
    ''' OK is 0, the same as enNoError.
    ''' </summary>
    Public Enum enResultInsertNewDevice
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        OK = enNoError
    End Enum

    Public Enum enResultUpdateBox4Device_KO
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enResultUpdateRoom4Device_KO
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    ''' <summary>
    ''' This enum and the others in this group without -3 cannot report a dictionary error.
    ''' </summary>
    Public Enum enResultUpdateCollection
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum
    Public Enum enResultUpdateKeyObject
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum
    Public Enum enResultUpdateGroup
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum
    Public Enum enResultUpdateSystem
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum
    ''' <summary>
    ''' EndProcessOk equals enNoError (0).
    ''' </summary>
    Public Enum enResultCollection4System
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
        EndProcessOk = enNoError
    End Enum
    ''' <summary>
    ''' OK aliases 0, matching enResultInsertNewDevice.
    ''' </summary>
    Public Enum enResultInsertNewKeyObject
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        OK = enNoError
    End Enum


    ''' <summary>
    ''' The status-log and status-read enums that follow share the four-value scheme without -3.
    ''' </summary>
    Public Enum enGetReadStatusLog
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum

    Public Enum enGetListStatusLog
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum


    Public Enum enGetReadDeviceStatus
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum
    Public Enum enGetReadKeyOStatus
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum

    Public Enum enSetUpdateStatus
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDbDataError = -4
    End Enum
    Public Enum enGetFamily
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
#End Region

#Region " Enumerators "
#If False Then ' a repeat: the build takes the enum of SqlConnector.KeyObjectsAndStatus.vb or SqlConnector.InterfacesAndInstallation.vb
    Public Enum enLoadInstallation
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
#End If

    ''' <summary>
    ''' Success aliases 0, so Success and enNoError compare as equal.
    ''' </summary>
    Public Enum enGetAllowedVirginKeyObject4Device
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        Success = enNoError
    End Enum
    Public Enum enGetAllowedKeyObject4VirginKeyO
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        Success = enNoError
    End Enum
#If False Then ' a repeat: the build takes the enum of SqlConnector.KeyObjectsAndStatus.vb or SqlConnector.InterfacesAndInstallation.vb
    Public Enum enDeleteKeyObject
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
#End If

    ''' <summary>
    ''' OK is 0 and NO_DATA_RESPONSE is -2. Each alias has the same value as its en-prefixed member.
    ''' </summary>
    Public Enum enGetCatalogueKeyObjectGeneralData
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        OK = enNoError
        NO_DATA_RESPONSE = enNoData
    End Enum

    ''' <summary>
    ''' enItemNotFound equals enNoData (-2).
    ''' </summary>
    Public Enum enGetCatalogueCollection4KeyObject
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        enItemNotFound = enNoData
    End Enum

    ''' <summary>
    ''' OK aliases enNoError (0).
    ''' </summary>
    Public Enum enGetCatalogueListBus
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        OK = enNoError
    End Enum

    Public Enum enGetCatalogueListSystem
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

#If False Then ' a repeat: the build takes the enum of SqlConnector.KeyObjectsAndStatus.vb or SqlConnector.InterfacesAndInstallation.vb
    Public Enum enGetRT_AS_BUS_INTERFACE
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum
#End If

    Public Enum enResultUpdateBusInterface_Address
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enGetDevice4Catalogue
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    ''' <summary>
    ''' enItemNoFound equals enNoData (-2).
    ''' </summary>
    Public Enum enTherisKoInCollection
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        enItemNoFound = enNoData
    End Enum

    ''' <summary>
    ''' enItemNoFound is -2 here too, so it matches enNoData.
    ''' </summary>
    Public Enum enGetListAddressForCollection
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        enItemNoFound = enNoData
    End Enum

    Public Enum enGetListAllowedKeyObject4Device
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    ''' <summary>
    ''' OK and NO_DATA_RESPONSE follow the same aliasing as enGetCatalogueKeyObjectGeneralData.
    ''' </summary>
    Public Enum enResultGetDeviceCataloguePic
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
        OK = enNoError
        NO_DATA_RESPONSE = enNoData
    End Enum
#End Region


#Region " Enumerators "
    ''' <summary>
    ''' The delete enums all use the full five-value scheme from 0 to -4.
    ''' </summary>
    Public Enum enDeleteRoom
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enDeleteSystem
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enDeleteBus
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enDeleteBox
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enDeleteDevice
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    Public Enum enResultUpdateAux
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enDictionaryError = -3
        enDbDataError = -4
    End Enum

    ''' <summary>
    ''' Has only two distinct values, 1 and 2, and every other member is an alias of one of them.
    ''' For example, xmlfrontcontroll and XML25 equal 1, while xmlcache and Livello2 equal 2. GetBox
    ''' and GetITEMSbyLevlBus test only for 1, so anything else selects the bus levels up to 2.
    ''' </summary>
    Public Enum enXMLType
        XML_L3 = 1
        XML_L2 = 2
        Livello3 = XML_L3
        IsL3 = XML_L3
        XMLType_3 = XML_L3
        XML25 = XML_L3
        Livello2 = XML_L2
        IsL2 = XML_L2
        xmlfrontcontroll = XML_L3
        xmlcache = XML_L2
    End Enum
#End Region

#Region " Class "


#End Region


#Region " Public Methods "

#End Region

#Region " Private Methods "

#End Region

#Region " Properties "

#End Region

End Class
