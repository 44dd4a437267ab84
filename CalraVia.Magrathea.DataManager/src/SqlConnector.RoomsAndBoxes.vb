Imports System.Data.SQLite

' Rooms and boxes of the project: the reads that LoadStaticDataFromProject needs and the box writes.
Partial Public Class SqlConnector

    ''' <summary>Runs one statement on the project, inside the open transaction if any; returns the rows touched.</summary>
    Private Function ExecuteProject(ByVal SQL As String, ByVal ParamArray Values() As Object) As Integer
        ' Runs inside the open project transaction when there is one, so the write commits or
        ' rolls back with it.
        Dim Command As New SQLiteCommand(SQL, lcSQLiteConnectionPrj)
        If lcTransactionInAction Then Command.Transaction = lcSQLiteTransaction
        For i As Integer = 0 To Values.Length - 1
            ' Each value binds by position as @p0, @p1 and so on, so the SQL must name its
            ' placeholders that way, in argument order.
            Command.Parameters.AddWithValue("@p" & i, Values(i))
        Next
        Ins2Log("ExecuteProject", "SQL:" & SQL)
        ' Returns the affected row count. There is no Try here, so exceptions reach the caller,
        ' which logs them and maps them to its own failure result.
        Return Command.ExecuteNonQuery()
    End Function

    ''' <summary>Fills DS_out with one table named after the project table read.</summary>
    Private Function FillProjectTable(ByVal TableName As String, ByRef DS_out As DataSet) As Boolean
        Try
            ' The table name is concatenated into the SQL text, so only the fixed names passed by
            ' GetListRoom and GetListBox should reach it.
            Dim Command As New SQLiteCommand("SELECT * FROM " & TableName, lcSQLiteConnectionPrj)
            If lcTransactionInAction Then Command.Transaction = lcSQLiteTransaction
            Dim DT As New DataTable(TableName)
            Dim Adapter As New SQLiteDataAdapter(Command)
            Adapter.Fill(DT)
            ' DS_out is replaced only after Fill succeeds, so on failure the caller's DataSet is
            ' left as it was.
            DS_out = New DataSet
            DS_out.Tables.Add(DT)
            Return True
        Catch ex As Exception
            Ins2Log("FillProjectTable", ex.ToString)
            Return False
        End Try
    End Function

    Public Function GetListRoom(ByRef DS_out As DataSet) As Boolean
        Return FillProjectTable("RT_COLLECTION_ROOM", DS_out)
    End Function

    Public Function GetListBox(ByRef DS_out As DataSet) As Boolean
        Return FillProjectTable("RT_COLLECTION_BOX", DS_out)
    End Function

    Public Function SetNewBox(ByVal BOX_TYPE As Integer, ByVal BOX_TYPE_DESCR As String, ByVal BOX_DESCR As String, ByVal ID_ROOM As Integer, ByRef ID_BOX As Integer) As Boolean
        Try
            ' ID_BOX is the output id, computed as the current maximum plus one, e.g. a maximum of
            ' 7 gives 8. It keeps that value even if the insert below then fails.
            If Not GetNewIndex("RT_COLLECTION_BOX", "ID_BOX", ID_BOX) Then Return False
            ' The argument order must match @p0 to @p4 in the column list. The result is True only
            ' when a row was inserted.
            Return ExecuteProject("INSERT INTO RT_COLLECTION_BOX (ID_BOX,ID_ROOM,BOX_TYPE,BOX_TYPE_DESCR,BOX_DESCR) VALUES(@p0,@p1,@p2,@p3,@p4)",
                                  ID_BOX, ID_ROOM, BOX_TYPE, BOX_TYPE_DESCR, BOX_DESCR) > 0
        Catch ex As Exception
            Ins2Log("SetNewBox", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>A type or room left Nothing keeps the stored one.</summary>
    Public Function UpdateBox(ByVal ID_BOX As Integer, ByVal BOX_TYPE As Integer?, ByVal BOX_TYPE_DESCR As String, ByVal BOX_DESCR As String, ByVal ID_ROOM As Integer?) As Boolean
        Try
            ' A missing room, type or type description is bound as DBNull, so COALESCE(NULL,
            ' column) keeps the stored value. BOX_DESCR has no COALESCE and is always overwritten.
            ' The result is False when no box has ID_BOX.
            Return ExecuteProject("UPDATE RT_COLLECTION_BOX SET ID_ROOM=COALESCE(@p1,ID_ROOM),BOX_TYPE=COALESCE(@p2,BOX_TYPE),BOX_TYPE_DESCR=COALESCE(@p3,BOX_TYPE_DESCR),BOX_DESCR=@p4 WHERE ID_BOX=@p0",
                                  ID_BOX, If(ID_ROOM.HasValue, CObj(ID_ROOM.Value), DBNull.Value), If(BOX_TYPE.HasValue, CObj(BOX_TYPE.Value), DBNull.Value),
                                  If(BOX_TYPE_DESCR, CObj(DBNull.Value)), BOX_DESCR) > 0
        Catch ex As Exception
            Ins2Log("UpdateBox", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>Deleting an ID that does not exist returns enNoData, as DeleteRoom does.</summary>
    Public Function DeleteBox(ByVal ID_RT_BOX As Integer) As enDeleteBox
        Try
            ' Zero deleted rows means no box had that id.
            If ExecuteProject("DELETE FROM RT_COLLECTION_BOX WHERE ID_BOX=@p0", ID_RT_BOX) <= 0 Then Return enDeleteBox.enNoData
            Return enDeleteBox.enNoError
        Catch ex As Exception
            Ins2Log("DeleteBox", ex.ToString)
            Return enDeleteBox.enGenericError
        End Try
    End Function

    ''' <summary>Moves the devices of a box to another box.</summary>
    Public Function UpdateBox4Device_KO(ByVal ID_RT_BOX_OLD As Integer, ByVal ID_RT_BOX_NEW As Integer) As enResultUpdateBox4Device_KO
        Try
            ' @p0 is the old box and @p1 the new one. The row count is ignored, so a box with no
            ' devices still gives enNoError.
            ExecuteProject("UPDATE RT_DEVICE SET ID_BOX=@p1 WHERE ID_BOX=@p0", ID_RT_BOX_OLD, ID_RT_BOX_NEW)
            Return enResultUpdateBox4Device_KO.enNoError
        Catch ex As Exception
            Ins2Log("UpdateBox4Device_KO", ex.ToString)
            Return enResultUpdateBox4Device_KO.enGenericError
        End Try
    End Function

    ''' <summary>Sets the description and, when given, the aux subtype of an aux collection.</summary>
    Public Function UpdateAux(ByVal ID_RT_COLLECTION As Integer, ByVal User_Descr As String, ByVal ID_AUX_SUBTYPE As Integer?) As Boolean
        Try
            ' DESCR is always overwritten, while a missing subtype keeps the stored one. The
            ' result is False when no collection matches.
            Return ExecuteProject("UPDATE RT_COLLECTION_OBJECTS SET DESCR=@p1,ID_AUX_SUBTYPE=COALESCE(@p2,ID_AUX_SUBTYPE) WHERE ID_COLLECTION=@p0",
                                  ID_RT_COLLECTION, User_Descr, If(ID_AUX_SUBTYPE.HasValue, CObj(ID_AUX_SUBTYPE.Value), DBNull.Value)) > 0
        Catch ex As Exception
            Ins2Log("UpdateAux", ex.ToString)
            Return False
        End Try
    End Function

End Class
