' Creates, reads, updates and deletes the project records of SqlConnector: the project row in
' RT_APARTMENT_FUNCTIONS, bus rows in RT_BUS and system rows in RT_SYSTEM. One lookup checks
' AS_BUS_SYSTEM on the catalogue connection. The insert methods draw a new ID and a new
' PROGRESSIVE from GetNewIndex and hand both back through ByRef arguments, so a project ID can
' feed SetNewBus and a bus ID can feed SetNewSystem. All work goes through the shared connections
' lcSQLiteConnectionPrj and lcSQLiteConnectionCatalogue. Exceptions are logged with Ins2Log and
' returned as the method's result enum.
Imports System.Data.Sql
Imports System.Data.DataTable
Imports System.Data.DataColumn
Imports CalraVia.Magrathea.DataManager.enProjectConstants
Imports CalraVia.Core
Imports System.Data.SQLite
Imports BTLogger

Partial Public Class SqlConnector


    ''' <summary>
    ''' Adds one project row and returns its new ID_APARTMENT through the ByRef argument. It returns
    ''' enNoData when no index is obtained, enNoError when the insert writes a row, enDbDataError
    ''' when it writes none, and enGenericError on any exception.
    ''' </summary>
    Public Function SetNewProject(ByVal Name As String, ByVal Ver As String, ByVal ProjectGuid As Guid, ByRef ID_APARTMENT As Integer) As enResultSetNewProject
        Try

            Ins2Log("SetNewProject", "========= Start procedure =========")

            Dim lcResult As Integer

            'Recupera il nuovo indice di config ID_APARTMENT
            lcResult = GetNewIndex("RT_APARTMENT_FUNCTIONS", "ID_APARTMENT", ID_APARTMENT)

            ' lcResult is an Integer, so False compares as 0, and a zero result from GetNewIndex
            ' stops the method before anything is written.
            If lcResult = False Then
                Return enResultSetNewProject.enNoData
            End If

            Dim lcProgressive As Integer
            ' PROGRESSIVE is drawn with its own call, so it need not equal the ID; for example, ID
            ' 4 can be stored with PROGRESSIVE 9.
            lcResult = GetNewIndex("RT_APARTMENT_FUNCTIONS", "PROGRESSIVE", lcProgressive)

            If lcResult = False Then
                Return enResultSetNewProject.enNoData
            End If

            Dim CMD As New SQLiteCommand
            Dim SQL As String

            'Inserisce il progetto
            SQL = "INSERT INTO RT_APARTMENT_FUNCTIONS (ID_APARTMENT,DESCR,PROGRESSIVE,CONFIG_TYPE,PROJECT_ID) VALUES(@ID_APARTMENT,@DESCR,@PROGRESSIVE,@CONFIG_TYPE,@PROJECT_ID)"

            CMD.CommandText = SQL
            Ins2Log("SetNewProject", "SQL:" & SQL)
            CMD.Parameters.AddWithValue("@ID_APARTMENT", ID_APARTMENT)
            CMD.Parameters.AddWithValue("@DESCR", Name)
            CMD.Parameters.AddWithValue("@PROGRESSIVE", lcProgressive)
            ' CONFIG_TYPE is written as the fixed value 1 for every project created here.
            CMD.Parameters.AddWithValue("@CONFIG_TYPE", 1)
            ' The Guid is stored as text in its default form: 32 hex digits in hyphen-separated
            ' groups.
            CMD.Parameters.AddWithValue("@PROJECT_ID", ProjectGuid.ToString)


            CMD.Connection = lcSQLiteConnectionPrj

            lcResult = CMD.ExecuteNonQuery

            ' ExecuteNonQuery returns the number of affected rows, so one inserted row gives 1 and
            ' takes the success path.
            If lcResult > 0 Then
                Ins2Log("SetNewProject", "Procedure Ok")
                Return enResultSetNewProject.enNoError
            End If

            Return enResultSetNewProject.enDbDataError

        Catch ex As Exception
            Ins2Log("SetNewProject", ex.ToString)
            Return enResultSetNewProject.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Loads every RT_APARTMENT_FUNCTIONS row into a DataSet returned through DS_out. The table is
    ''' named RT_APARTMENT_FUNCTIONS so callers can find it by name.
    ''' </summary>
    Public Function GetProjectData(ByRef DS_out As System.Data.DataSet) As enResultGetProjectData

        Try
            Ins2Log("GetProjectData", "========= Start procedure =========")

            Dim lcResult As Integer
            Dim CMD As New SQLiteCommand
            Dim DA As New SQLiteDataAdapter
            Dim SQL As String
            SQL = "SELECT * FROM RT_APARTMENT_FUNCTIONS "
            CMD.CommandText = SQL
            Ins2Log("GetProjectData", "SQL:" & SQL)

            ' DS_out is replaced before the query runs. After enNoData, the caller holds an empty
            ' DataSet rather than its earlier value.
            DS_out = New DataSet
            Dim DT As DataTable = New DataTable
            DT.TableName = "RT_APARTMENT_FUNCTIONS"
            CMD.CommandText = SQL
            DA.SelectCommand = CMD

            DA.SelectCommand.Connection = lcSQLiteConnectionPrj

            ' Fill returns the number of rows loaded, which is logged and decides the result.
            lcResult = DA.Fill(DT)

            Ins2Log("GetProjectData", "Recordcount:" & lcResult)

            ' The table is added only when it has rows. After enNoData the DataSet has no tables,
            ' so reading Tables(0) would fail.
            If lcResult > 0 Then
                DS_out.Tables.Add(DT)
                Ins2Log("GetProjectData", "Procedure Ok")
                Return enResultGetProjectData.enNoError
            Else
                Return enResultGetProjectData.enNoData
            End If


        Catch ex As Exception
            Ins2Log("GetProjectData", ex.ToString)
            Return enResultGetProjectData.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Adds a bus under the given apartment and returns its new ID_BUS and PROGRESSIVE through
    ''' ByRef arguments. For example, if GetNewIndex yields 12 and 5, the method inserts ID_BUS 12
    ''' with PROGRESSIVE 5 and leaves those values in ID_RT_BUS and PROGRESSIVE.
    ''' </summary>
    Public Function SetNewBus(ByVal ID_APARTMENT As Integer, ByVal BusType As Integer, ByVal Level As Integer, ByVal User_Descr As String, ByRef ID_RT_BUS As Integer, ByRef PROGRESSIVE As Integer) As enResultSetNewBus
        Try

            Ins2Log("SetNewBus", "========= Start procedure =========")

            'Recupera il nuovo indice di config ID_BUS
            Dim lcResult As Integer

            ' A zero result here or from the next call returns enNoData before the insert runs.
            lcResult = GetNewIndex("RT_BUS", "ID_BUS", ID_RT_BUS)

            If lcResult = False Then
                Return enResultSetNewBus.enNoData
            End If

            lcResult = GetNewIndex("RT_BUS", "PROGRESSIVE", PROGRESSIVE)

            If lcResult = False Then
                Return enResultSetNewBus.enNoData
            End If

            Dim CMD As New SQLiteCommand
            Dim SQL As String

            'Inserisce il Bus
            SQL = "INSERT INTO RT_BUS (ID_BUS,BUS_TYPE,LEVEL,DESCR,ID_APARTMENT,PROGRESSIVE) VALUES(@ID_BUS,@BUS_TYPE,@LEVEL,@User_Descr,@ID_APARTMENT,@PROGRESSIVE)"
            ' The user text goes into the DESCR column, and ID_APARTMENT links the bus to a
            ' project row created by SetNewProject.
            CMD.CommandText = SQL
            Ins2Log("SetNewBus", "SQL:" & SQL)
            CMD.Parameters.AddWithValue("@ID_BUS", ID_RT_BUS)
            CMD.Parameters.AddWithValue("@BUS_TYPE", BusType)
            CMD.Parameters.AddWithValue("@LEVEL", Level)
            CMD.Parameters.AddWithValue("@User_Descr", User_Descr)
            CMD.Parameters.AddWithValue("@ID_APARTMENT", ID_APARTMENT)
            CMD.Parameters.AddWithValue("@PROGRESSIVE", PROGRESSIVE)

            CMD.Connection = lcSQLiteConnectionPrj

            lcResult = CMD.ExecuteNonQuery

            If lcResult > 0 Then
                Ins2Log("SetNewBus", "Procedure Ok")
                Return enResultSetNewBus.enNoError
            End If

            ' Reached only when the insert ran without an exception but reported no affected row.
            Return enResultSetNewBus.enDbDataError

        Catch ex As Exception
            Ins2Log("SetNewBus", ex.ToString)
            Return enResultSetNewBus.enGenericError
        End Try
    End Function
    ''' <summary>
    ''' Changes only the DESCR column of one bus. The ID is joined into the SQL text, while the
    ''' description is bound as a parameter, so quotes in the description are stored as given.
    ''' </summary>
    Public Function UpdateBus(ByVal ID_RT_BUS As Integer, ByVal User_Descr As String) As enResultUpdateBus
        Try

            Ins2Log("UpdateBus", "========= Start procedure =========")

            Dim CMD As New SQLiteCommand
            Dim SQL As String

            Dim lcResult As Integer

            'Aggiorna il Bus
            SQL = "UPDATE RT_BUS SET DESCR = @User_Descr WHERE ID_BUS=" & ID_RT_BUS

            CMD.CommandText = SQL
            Ins2Log("UpdateBus", "SQL:" & SQL)
            CMD.Parameters.AddWithValue("@User_Descr", User_Descr)
            CMD.Connection = lcSQLiteConnectionPrj

            ' No row with that ID_BUS gives 0 affected rows and enDbDataError, not an exception.
            lcResult = CMD.ExecuteNonQuery

            If lcResult > 0 Then
                Ins2Log("UpdateBus", "Procedure Ok")
                Return enResultUpdateBus.enNoError
            End If

            Return enResultUpdateBus.enDbDataError

        Catch ex As Exception
            Ins2Log("UpdateBus", ex.ToString)
            Return enResultUpdateBus.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as UpdateBus for the Interface_Address column. The address is bound
    ''' as a string parameter and is not checked here.
    ''' </summary>
    Public Function UpdateBusInterface_Address(ByVal ID_RT_BUS As Integer, ByVal Interface_Address As String) As enResultUpdateBusInterface_Address
        Try

            Ins2Log("UpdateBusInterface_Address", "========= Start procedure =========")

            Dim CMD As New SQLiteCommand
            Dim SQL As String

            Dim lcResult As Integer

            'Aggiorna il Bus
            SQL = "UPDATE RT_BUS SET Interface_Address = @Interface_Address WHERE ID_BUS=" & ID_RT_BUS

            CMD.CommandText = SQL
            Ins2Log("UpdateBusInterface_Address", "SQL:" & SQL)
            CMD.Parameters.AddWithValue("@Interface_Address", Interface_Address)
            CMD.Connection = lcSQLiteConnectionPrj

            lcResult = CMD.ExecuteNonQuery

            If lcResult > 0 Then
                Ins2Log("UpdateBusInterface_Address", "Procedure Ok")
                Return enResultUpdateBusInterface_Address.enNoError
            End If

            Return enResultUpdateBusInterface_Address.enDbDataError

        Catch ex As Exception
            Ins2Log("UpdateBusInterface_Address", ex.ToString)
            Return enResultUpdateBusInterface_Address.enGenericError
        End Try
    End Function
    ''' <summary>
    ''' Deletes one bus row by ID and runs a single statement, on RT_BUS only.
    ''' </summary>
    Public Function DeleteBus(ByVal ID_RT_BUS As Integer) As enDeleteBus
        Try

            Ins2Log("DeleteBus", "========= Start procedure =========")

            Dim CMD As New SQLiteCommand

            ' Attaching lcSQLiteTransaction puts this delete inside the caller's open transaction,
            ' so it is committed or rolled back with the caller's other work.
            If lcTransactionInAction Then
                CMD.Transaction = lcSQLiteTransaction
            End If

            Dim SQL As String
            Dim Result As Integer

            'Cancella da RT_BUS
            SQL = "DELETE FROM  RT_BUS WHERE ID_BUS = " & ID_RT_BUS

            ' For ID 7 the text is "DELETE FROM  RT_BUS WHERE ID_BUS = 7".
            CMD.CommandText = SQL
            Ins2Log("DeleteBus", "SQL:" & SQL)


            CMD.Connection = lcSQLiteConnectionPrj

            Result = CMD.ExecuteNonQuery

            ' Zero deleted rows means no bus had that ID and maps to enNoData; any positive count
            ' is success.
            If Result <= 0 Then
                Return enDeleteBus.enNoData
            End If

            Return enDeleteBus.enNoError


        Catch ex As Exception
            Ins2Log("DeleteBus", ex.ToString)
            Return enDeleteBus.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Adds a system of the given type under a bus and returns its new ID_SYSTEM and PROGRESSIVE
    ''' through ByRef arguments. It uses the same index, insert and result steps as SetNewBus and
    ''' also joins the shared transaction when one is active.
    ''' </summary>
    Public Function SetNewSystem(ByVal ID_RT_BUS As Integer, ByVal System_Type As String, ByVal User_Descr As String, ByRef ID_RT_SYSTEM As Integer, ByRef PROGRESSIVE As Integer) As enResultSetNewSystem
        Try

            Ins2Log("SetNewSystem", "========= Start procedure =========")

            'Recupera il nuovo indice di config ID_SYSTEM
            Dim lcResult As Integer


            lcResult = GetNewIndex("RT_SYSTEM", "ID_SYSTEM", ID_RT_SYSTEM)

            If lcResult = False Then
                Return enResultSetNewSystem.enNoData
            End If

            lcResult = GetNewIndex("RT_SYSTEM", "PROGRESSIVE", PROGRESSIVE)

            If lcResult = False Then
                Return enResultSetNewSystem.enNoData
            End If

            Dim CMD As New SQLiteCommand
            Dim SQL As String

            'Inserisce il Sistema
            If lcTransactionInAction Then
                CMD.Transaction = lcSQLiteTransaction
            End If

            ' System_Type is a String here, unlike the Integer BusType in SetNewBus, and is bound
            ' as text.
            SQL = "INSERT INTO RT_SYSTEM (ID_SYSTEM,SYSTEM_TYPE,DESCR,ID_BUS,PROGRESSIVE) VALUES(@ID_SYSTEM,@SYSTEM_TYPE,@DESCR,@ID_BUS,@PROGRESSIVE)"
            CMD.CommandText = SQL
            Ins2Log("SetNewSystem", "SQL:" & SQL)
            CMD.Parameters.AddWithValue("@ID_SYSTEM", ID_RT_SYSTEM)
            CMD.Parameters.AddWithValue("@SYSTEM_TYPE", System_Type)
            CMD.Parameters.AddWithValue("@DESCR", User_Descr)
            CMD.Parameters.AddWithValue("@ID_BUS", ID_RT_BUS)
            CMD.Parameters.AddWithValue("@PROGRESSIVE", PROGRESSIVE)
            CMD.Connection = lcSQLiteConnectionPrj

            lcResult = CMD.ExecuteNonQuery

            If lcResult > 0 Then
                Ins2Log("SetNewSystem", "Procedure Ok")
                Return enResultSetNewSystem.enNoError
            End If

            Return enResultSetNewSystem.enDbDataError

        Catch ex As Exception
            Ins2Log("SetNewSystem", ex.ToString)
            Return enResultSetNewSystem.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Checks the catalogue database, not the project database, for an AS_BUS_SYSTEM row pairing
    ''' the two IDs. Every failure path returns False, so the caller cannot tell a database error
    ''' from a missing pair.
    ''' </summary>
    Public Function ValidateSystembyBus(ByVal ID_BUS As Integer, ByVal ID_System As Integer) As Boolean

        Try

            Ins2Log("ValidateSystembyBus", "========= Start procedure =========")

            Dim CMD As New SQLiteCommand
            Dim SQL As String = "SELECT * FROM AS_BUS_SYSTEM WHERE ID_BUS=" & ID_BUS & " AND ID_SYSTEM=" & ID_System
            CMD.CommandText = SQL
            Ins2Log("ValidateSystembyBus", "SQL:" & SQL)
            CMD.Connection = lcSQLiteConnectionCatalogue

            ' ExecuteScalar returns the first column of the first matching row. When no row
            ' matches it returns Nothing, which converts to 0 and so to False.
            Dim lcResult As Integer = CMD.ExecuteScalar

            ' True therefore needs a matching row whose first column holds a positive number.
            If lcResult > 0 Then
                Ins2Log("ValidateSystembyBus", "Procedure Ok")
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Ins2Log("ValidateSystembyBus", ex.ToString)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Follows the same steps as UpdateBus for RT_SYSTEM.DESCR; an unknown ID_SYSTEM gives
    ''' enDbDataError.
    ''' </summary>
    Public Function UpdateSystem(ByVal ID_RT_SYSTEM As Integer, ByVal User_Descr As String) As enResultUpdateSystem
        Try

            Ins2Log("UpdateSystem", "========= Start procedure =========")


            Dim CMD As New SQLiteCommand
            Dim SQL As String

            Dim lcResult As Integer

            'Aggiorna il Sistema
            SQL = "UPDATE RT_SYSTEM SET DESCR = @User_Descr WHERE ID_SYSTEM=" & ID_RT_SYSTEM

            CMD.CommandText = SQL
            Ins2Log("UpdateSystem", "SQL:" & SQL)
            CMD.Parameters.AddWithValue("@User_Descr", User_Descr)
            CMD.Connection = lcSQLiteConnectionPrj

            lcResult = CMD.ExecuteNonQuery

            If lcResult > 0 Then
                Ins2Log("UpdateSystem", "Procedure Ok")
                Return enResultUpdateSystem.enNoError
            End If

            Return enResultUpdateSystem.enDbDataError

        Catch ex As Exception
            Ins2Log("UpdateSystem", ex.ToString)
            Return enResultUpdateSystem.enGenericError
        End Try
    End Function
    ''' <summary>
    ''' Deletes a system, then its rows in RT_COLLECTION_OBJECTS, SYSTEM_STRUCT and RT_GROUP. One
    ''' command object is reused, so the transaction set at the start covers all four statements.
    ''' </summary>
    Public Function DeleteSystem(ByVal ID_RT_System As Integer) As enDeleteSystem
        Try

            Ins2Log("DeleteSystem", "========= Start procedure =========")

            Dim CMD As New SQLiteCommand

            If lcTransactionInAction Then
                CMD.Transaction = lcSQLiteTransaction
            End If

            Dim SQL As String
            Dim Result As Integer

            'Cancella da RT_SYSTEM
            SQL = "DELETE FROM  RT_SYSTEM WHERE ID_System = " & ID_RT_System

            CMD.CommandText = SQL
            Ins2Log("DeleteDevice", "SQL:" & SQL)

            CMD.Connection = lcSQLiteConnectionPrj

            Result = CMD.ExecuteNonQuery

            ' Only the RT_SYSTEM delete decides the outcome. If no system row is removed, the
            ' method returns enNoData and the dependent tables are not touched.
            If Result <= 0 Then
                Return enDeleteSystem.enNoData
            End If

            'Cancella da RT_COLLECTION_OBJECTS
            SQL = "DELETE FROM  RT_COLLECTION_OBJECTS WHERE ID_SYSTEM = " & ID_RT_System
            ' From here on the affected-row counts do not change the result. A system with no
            ' collection objects, struct rows or groups still returns enNoError.
            CMD.CommandText = SQL
            Ins2Log("DeleteDevice", "SQL:" & SQL)

            CMD.Connection = lcSQLiteConnectionPrj

            Result = CMD.ExecuteNonQuery

            If Result <= 0 Then
            End If

            'Cancella da SYSTEM_STRUCT
            SQL = "DELETE FROM  SYSTEM_STRUCT WHERE ID_SYSTEM = " & ID_RT_System
            CMD.CommandText = SQL
            Ins2Log("DeleteDevice", "SQL:" & SQL)

            CMD.Connection = lcSQLiteConnectionPrj

            Result = CMD.ExecuteNonQuery

            If Result <= 0 Then
            End If

            'Cancella da RT_GROUP
            SQL = "DELETE FROM  RT_GROUP WHERE ID_SYSTEM = " & ID_RT_System
            CMD.CommandText = SQL
            Ins2Log("DeleteDevice", "SQL:" & SQL)

            CMD.Connection = lcSQLiteConnectionPrj

            Result = CMD.ExecuteNonQuery

            If Result <= 0 Then
            End If
            ' Reaching this point means the system row was deleted. An exception in a later delete
            ' goes to the catch and returns enGenericError after the earlier deletes have already
            ' run.
            Return enDeleteSystem.enNoError


        Catch ex As Exception
            Ins2Log("DeleteSystem", ex.ToString)
            Return enDeleteSystem.enGenericError
        End Try
    End Function

End Class
