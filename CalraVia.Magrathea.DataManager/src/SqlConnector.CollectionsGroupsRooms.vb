' Copies a catalogue system's definitions into the project database and maintains the project's
' collection, group and room rows. InsertCollection4System reads from lcSQLiteConnectionCatalogue
' and writes to lcSQLiteConnectionPrj in a fixed order: collection objects, then a lookup of the
' system's bus and apartment, then system structure rows, and for automation systems the groups.
' The other methods each run one or two parameterised statements on the project connection and
' turn the affected-row count into a result enum. InsertCollection4System, ListCollection and
' DeleteRoom attach the shared lcSQLiteTransaction when lcTransactionInAction is set; the others
' leave the command's Transaction unset.
#Region "Imports"

Imports System
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security
Imports System.Security.Cryptography

Imports CalraVia.Core.Asynch
Imports BtLogger
Imports CyneVex


#End Region
Partial Public Class SqlConnector

#Region "Costant"


#End Region

#Region " Variables / Properties "


#End Region


#Region " MultiMedia Management "
    ''' <summary>
    ''' Insert collection data
    ''' </summary>
    ''' <param name="ID_System"></param>
    ''' <param name="ID_RT_System"></param>
    ''' <param name="ListBTGroup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertCollection4System(ByVal ID_System As Integer, _
                                    ByVal ID_RT_System As Integer, _
                                    ByRef ListBTGroup As SafeObservableCollection(Of BTGroup)) As enResultCollection4System
        ' Any exception raised by the reads, the inserts or a DataRow conversion is logged and
        ' turned into enGenericError, so the caller only ever receives an enum value and never an
        ' exception.
        Try
            Ins2Log("InsertCollection4System", "========= Start procedure =========")
            ' --------------------------------------------------------------------------------------------------------------------
            ' ----  RT_COLLECTION_OBJECTS
            ' --------------------------------------------------------------------------------------------------------------------
            Ins2Log("InsertCollection4System", "RT_COLLECTION_OBJECTS")

            ' The same row variable is shared by all three loops below; each For Each reassigns
            ' it, so it always refers to a row of the table currently being walked.
            Dim lcDataRow As DataRow
            ' This command and lcSqlDataAdapter are reused for each catalogue read (collections,
            ' objects, groups), with CommandText and the target DataTable swapped each time. They
            ' run on the catalogue connection and never get the project transaction.
            Dim lcSQLiteCommand As New SQLite.SQLiteCommand
            Dim lcSqlDataAdapter As New SQLite.SQLiteDataAdapter
            ' A second adapter serves the project-side bus and apartment lookup, so it can be
            ' bound to the project connection and transaction without rebinding the catalogue
            ' adapter.
            Dim lcSqlDataAdapter2 As New SQLite.SQLiteDataAdapter

            Dim lcRecordCount As Integer
            Dim lcSQLCom As String

            ' ID_System is the catalogue system key and appears only in catalogue queries.
            ' ID_RT_System is the project system key written into every inserted row. ORDER BY
            ' PROGRESSIVE makes the inserts run in progressive order.
            lcSQLCom = "SELECT * FROM RIF_MH_COLLECTION_OBJECTS WHERE ID_SYSTEM=" & ID_System & " ORDER BY PROGRESSIVE"
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("InsertCollection4System", "SQL:" & lcSQLCom)

            Dim lcDataTable As New DataTable

            lcSQLiteCommand.CommandText = lcSQLCom
            lcSqlDataAdapter.SelectCommand = lcSQLiteCommand
            lcSqlDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue

            ' Fill returns the number of rows loaded. Zero skips the insert block and goes
            ' straight to the bus and apartment lookup, so a system with no catalogue collections
            ' is not treated as an error.
            lcRecordCount = lcSqlDataAdapter.Fill(lcDataTable)

            Ins2Log("InsertCollection4System", "Recordcount:" & lcRecordCount)

            If lcRecordCount > 0 Then
                Dim lcSQLiteCommand2 As New SQLite.SQLiteCommand
                ' When a project transaction is open the inserts join it, so a rollback of that
                ' transaction also discards these rows.
                If Me.lcTransactionInAction Then

                    lcSQLiteCommand2.Transaction = Me.lcSQLiteTransaction

                End If
                For Each lcDataRow In lcDataTable.Rows
                    lcSQLCom = "INSERT INTO RT_COLLECTION_OBJECTS (ID_COLLECTION,COLLECTION_TYPE,KEY_CONF_COLLECTION,KEY_VALUE_COLLECTION,DESCR,ID_SYSTEM,PROGRESSIVE,AUX_ACTION,AUX_PRESENT,NUM_OBJ,VISIBLE,ID_AUX_SUBTYPE) VALUES(@ID_COLLECTION,@COLLECTION_TYPE,@KEY_CONF_COLLECTION,@KEY_VALUE_COLLECTION,@DESCR,@ID_SYSTEM,@PROGRESSIVE,@AUX_ACTION,@AUX_PRESENT,@NUM_OBJ,@VISIBLE,@ID_AUX_SUBTYPE)"

                    lcSQLiteCommand2.CommandText = lcSQLCom
                    Ins2Log("InsertCollection4System", "SQL:" & lcSQLCom)

                    ' The project collection ID is derived from the catalogue ID and the project
                    ' system. Catalogue ID_COLLECTION 5 in project system 3 gives (5 + 10000) * 3
                    ' = 30015. SYSTEM_STRUCT below uses the same formula so its rows point at
                    ' these collections, so a change here must also be made there.
                    lcSQLiteCommand2.Parameters.AddWithValue("@ID_COLLECTION", (lcDataRow("ID_COLLECTION") + 10000) * ID_RT_System)
                    lcSQLiteCommand2.Parameters.AddWithValue("@COLLECTION_TYPE", lcDataRow("COLLECTION_TYPE"))
                    lcSQLiteCommand2.Parameters.AddWithValue("@KEY_CONF_COLLECTION", lcDataRow("KEY_CONF_COLLECTION"))
                    lcSQLiteCommand2.Parameters.AddWithValue("@KEY_VALUE_COLLECTION", lcDataRow("KEY_VALUE_COLLECTION"))
                    lcSQLiteCommand2.Parameters.AddWithValue("@DESCR", lcDataRow("DESCR"))
                    lcSQLiteCommand2.Parameters.AddWithValue("@ID_SYSTEM", ID_RT_System)
                    lcSQLiteCommand2.Parameters.AddWithValue("@PROGRESSIVE", lcDataRow("PROGRESSIVE"))
                    ' A freshly copied collection starts with zero in all its runtime fields;
                    ' NUM_OBJ is later set by the Integer overload of UpdateCollection.
                    lcSQLiteCommand2.Parameters.AddWithValue("@AUX_ACTION", 0)
                    lcSQLiteCommand2.Parameters.AddWithValue("@AUX_PRESENT", 0)
                    lcSQLiteCommand2.Parameters.AddWithValue("@NUM_OBJ", 0)
                    lcSQLiteCommand2.Parameters.AddWithValue("@VISIBLE", 0)
                    lcSQLiteCommand2.Parameters.AddWithValue("@ID_AUX_SUBTYPE", 0)

                    ' Rows are read from the catalogue connection, but every insert goes to the
                    ' project connection.
                    lcSQLiteCommand2.Connection = Me.lcSQLiteConnectionPrj

                    ' A statement that affects no rows ends the whole procedure with enNoData.
                    ' This method does not remove rows it inserted before that point.
                    lcRecordCount = lcSQLiteCommand2.ExecuteNonQuery
                    If lcRecordCount <= 0 Then
                        Return enResultCollection4System.enNoData
                    End If
                Next
            End If

            ' -----------------------------------------------------------------------------------------------------------------
            '   Cerco il valore del apartment e del bus
            ' -----------------------------------------------------------------------------------------------------------------
            Ins2Log("InsertCollection4System", "Find ID_APARTMENT,ID_BUS")
            Dim ID_APARTMENT As Integer
            Dim ID_BUS As Integer
            Dim SYSTEM_TYPE As String = ""
            Dim lcSQLiteCommand3 As New SQLite.SQLiteCommand
            Dim lcDataTable2 As DataTable

            ' The bus comes from RT_SYSTEM and the apartment from RT_BUS through the inner join. A
            ' system whose bus has no RT_BUS row returns no row here.
            lcSQLCom = "SELECT " & _
            "RT_SYSTEM.id_bus," & _
            "RT_SYSTEM.SYSTEM_TYPE, " & _
            "RT_BUS.id_apartment " & _
        "FROM RT_SYSTEM " & _
            "INNER JOIN RT_BUS ON RT_SYSTEM.id_bus = RT_BUS.id_bus " & _
        "WHERE RT_SYSTEM.id_system =" & ID_RT_System

            ' LIST_DEVICE is only a label on this local DataTable; the table is not handed to the
            ' caller.
            lcDataTable2 = New DataTable
            lcDataTable2.TableName = "LIST_DEVICE"

            lcSQLiteCommand3.CommandText = lcSQLCom
            Ins2Log("InsertCollection4System", "SQL:" & lcSQLCom)

            lcSqlDataAdapter2.SelectCommand = lcSQLiteCommand3
            ' This read runs on the project connection, so it is also given the active
            ' transaction.
            If Me.lcTransactionInAction Then

                lcSQLiteCommand3.Transaction = Me.lcSQLiteTransaction

            End If
            lcSqlDataAdapter2.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSqlDataAdapter2.Fill(lcDataTable2)
            Ins2Log("GetDevice4Catalogue", "Recordcount:" & lcRecordCount)

            ' Only the first returned row is used (Exit For). If no row comes back, the system
            ' cannot be placed in an apartment and bus, and the procedure returns enNoData before
            ' any SYSTEM_STRUCT or group row is written.
            If lcRecordCount > 0 Then
                For Each lcDataRow In lcDataTable2.Rows
                    ID_APARTMENT = lcDataRow("ID_APARTMENT")
                    ID_BUS = lcDataRow("ID_BUS")
                    ' SYSTEM_TYPE keeps its empty default only on the path that has already
                    ' returned; from here on it decides whether the group step runs.
                    SYSTEM_TYPE = lcDataRow("SYSTEM_TYPE")
                    Exit For
                Next
                Ins2Log("GetDevice4Catalogue", String.Format("ID_APARTMENT:{0} ID_BUS:{1} SYSTEM_TYPE:{2}", ID_APARTMENT, ID_BUS, SYSTEM_TYPE))
            Else
                Return enResultCollection4System.enNoData
            End If


            ' -----------------------------------------------------------------------------------------------------------------
            '   Cerco il valore del system struct
            ' -----------------------------------------------------------------------------------------------------------------
            Ins2Log("InsertCollection4System", "SYSTEM_STRUCT")

            ' One SYSTEM_STRUCT row is created for each catalogue object of the system, and it
            ' places that object in the apartment and bus found above.
            lcSQLCom = "SELECT * FROM RIF_MH_OBJECT WHERE ID_SYSTEM=" & ID_System & " ORDER BY PROGRESSIVE"
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("InsertCollection4System", "SQL:" & lcSQLCom)


            lcSQLiteCommand.CommandText = lcSQLCom
            lcSqlDataAdapter.SelectCommand = lcSQLiteCommand
            lcSqlDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue
            lcDataTable = New DataTable

            lcRecordCount = lcSqlDataAdapter.Fill(lcDataTable)
            Ins2Log("InsertCollection4System", "Recordcount:" & lcRecordCount)

            If lcRecordCount > 0 Then
                Dim lcSQLiteCommand4 As New SQLite.SQLiteCommand
                If Me.lcTransactionInAction Then

                    lcSQLiteCommand4.Transaction = Me.lcSQLiteTransaction

                End If
                For Each lcDataRow In lcDataTable.Rows

                    lcSQLCom = "INSERT INTO SYSTEM_STRUCT (" & _
                    "ID_APARTMENT" & _
                    ",ID_BUS" & _
                    ",ID_SYSTEM" & _
                    ",ID_COLLECTION" & _
                    ",PROGRESSIVE" & _
                ") VALUES(" & _
                "@ID_APARTMENT" & _
                ",@ID_BUS" & _
                ",@ID_SYSTEM" & _
                ",@ID_COLLECTION" & _
                ",@PROGRESSIVE" & _
            ")"

                    lcSQLiteCommand4.CommandText = lcSQLCom
                    Ins2Log("InsertCollection4System", "SQL:" & lcSQLCom)


                    lcSQLiteCommand4.Parameters.AddWithValue("@ID_APARTMENT", ID_APARTMENT)
                    lcSQLiteCommand4.Parameters.AddWithValue("@ID_BUS", ID_BUS)
                    lcSQLiteCommand4.Parameters.AddWithValue("@ID_SYSTEM", ID_RT_System)
                    ' This uses the same (ID + 10000) * ID_RT_System mapping as
                    ' RT_COLLECTION_OBJECTS, so each structure row refers to a project collection
                    ' inserted earlier in this call.
                    lcSQLiteCommand4.Parameters.AddWithValue("@ID_COLLECTION", (lcDataRow("ID_COLLECTION") + 10000) * ID_RT_System)
                    lcSQLiteCommand4.Parameters.AddWithValue("@PROGRESSIVE", lcDataRow("PROGRESSIVE"))

                    lcSQLiteCommand4.Connection = Me.lcSQLiteConnectionPrj

                    lcRecordCount = lcSQLiteCommand4.ExecuteNonQuery
                    If lcRecordCount <= 0 Then
                        Return enResultCollection4System.enNoData
                    End If
                Next
            End If

            ' -----------------------------------------------------------------------------------------------------------------
            '   Se si tratta dei sistemi automazione cerco il valore del gruppo
            ' -----------------------------------------------------------------------------------------------------------------
            If SYSTEM_TYPE.ToUpper = "AUTOM" Then
                ' The ToUpper comparison ignores case. For any other system type the group step is
                ' skipped and ListBTGroup keeps whatever the caller passed in.
                Ins2Log("InsertCollection4System", "RT_GROUP")

                ' All catalogue groups are read, not a per-system subset. Their ID_GROUP values
                ' are copied unchanged, so the same ID_GROUP is inserted once for each automation
                ' system.
                lcSQLCom = "SELECT * FROM RIF_ANA_GROUP ORDER BY GROUP_NUMBER"
                lcSQLiteCommand.CommandText = lcSQLCom
                Ins2Log("InsertCollection4System", "SQL:" & lcSQLCom)


                lcSQLiteCommand.CommandText = lcSQLCom
                lcSqlDataAdapter.SelectCommand = lcSQLiteCommand
                lcSqlDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionCatalogue
                lcDataTable = New DataTable

                lcRecordCount = lcSqlDataAdapter.Fill(lcDataTable)
                Ins2Log("InsertCollection4System", "Recordcount:" & lcRecordCount)

                If lcRecordCount > 0 Then
                    Dim lcSQLiteCommand5 As New SQLite.SQLiteCommand
                    If Me.lcTransactionInAction Then
                        lcSQLiteCommand5.Transaction = Me.lcSQLiteTransaction
                    End If
                    ' The caller's collection is replaced, not appended to, and only when the
                    ' catalogue has at least one group.
                    ListBTGroup = New SafeObservableCollection(Of BTGroup)()

                    For Each lcDataRow In lcDataTable.Rows

                        lcSQLCom = "INSERT INTO RT_GROUP (" & _
                          "ID_GROUP" & _
                          ",ID_APARTMENT" & _
                          ",ID_BUS" & _
                          ",ID_SYSTEM" & _
                          ",DESCR" & _
                          ",GROUP_NUMBER" & _
                          ",IS_LIGHT_ZONE" & _
                          ",COLOR" & _
                      ") VALUES(" & _
                      "@ID_GROUP" & _
                      ",@ID_APARTMENT" & _
                      ",@ID_BUS" & _
                      ",@ID_SYSTEM" & _
                      ",@DESCR" & _
                      ",@GROUP_NUMBER" & _
                      ",@IS_LIGHT_ZONE" & _
                      ",@COLOR" & _
                  ")"

                        lcSQLiteCommand5.CommandText = lcSQLCom
                        Ins2Log("InsertCollection4System", "SQL:" & lcSQLCom)


                        lcSQLiteCommand5.Parameters.AddWithValue("@ID_GROUP", lcDataRow("ID_GROUP"))
                        lcSQLiteCommand5.Parameters.AddWithValue("@ID_APARTMENT", ID_APARTMENT)
                        lcSQLiteCommand5.Parameters.AddWithValue("@ID_BUS", ID_BUS)
                        lcSQLiteCommand5.Parameters.AddWithValue("@ID_SYSTEM", ID_RT_System)
                        lcSQLiteCommand5.Parameters.AddWithValue("@DESCR", lcDataRow("DESCR"))
                        lcSQLiteCommand5.Parameters.AddWithValue("@GROUP_NUMBER", lcDataRow("GROUP_NUMBER"))
                        lcSQLiteCommand5.Parameters.AddWithValue("@IS_LIGHT_ZONE", lcDataRow("IS_LIGHT_ZONE"))
                        lcSQLiteCommand5.Parameters.AddWithValue("@COLOR", lcDataRow("COLOR"))

                        lcSQLiteCommand5.Connection = Me.lcSQLiteConnectionPrj

                        lcRecordCount = lcSQLiteCommand5.ExecuteNonQuery
                        ' A group is added to ListBTGroup only after its RT_GROUP row has been
                        ' written, so the list mirrors the inserted rows. If an insert fails, the
                        ' method returns enNoData and the caller's list holds only the groups
                        ' written before the failure.
                        If lcRecordCount > 0 Then

                            Dim item As New BTGroup()
                            item.Desc = lcDataRow("DESCR")
                            item.Group_Number = lcDataRow("GROUP_NUMBER")
                            item.ID_RT_Group = lcDataRow("ID_GROUP")
                            item.is_light_zone = lcDataRow("IS_LIGHT_ZONE")
                            item.Color = lcDataRow("COLOR")
                            ListBTGroup.Add(item)
                        Else
                            Return enResultCollection4System.enNoData
                        End If
                    Next
                End If
            End If

            ' Reaching this point means every step either inserted all its rows or had nothing to
            ' insert.
            Ins2Log("InsertCollection4System", "Procedure Ok")
            Return enResultCollection4System.enNoError

        Catch ex As Exception
            'Gestione errore
            Ins2Log("InsertCollection4System", ex.ToString())
            Return enResultCollection4System.enGenericError
        End Try
    End Function


    ''' <summary>
    ''' Renames a project collection. ID_RT_COLLECTION is the derived project ID (e.g. 30015), not
    ''' the catalogue one. The description is bound as a parameter, while the integer key is
    ''' concatenated into the text. The command is not given the shared transaction.
    ''' </summary>
    Public Function UpdateCollection(ByVal ID_RT_COLLECTION As Integer, _
                                     ByVal User_Descr As String) As enResultUpdateCollection
        Try
            Ins2Log("UpdateCollection", "========= Start procedure =========")
            Dim lcSQLiteCommand As New SQLite.SQLiteCommand


            Dim lcRecordCount As Integer
            Dim lcSQLCom As String

            lcSQLCom = "UPDATE RT_COLLECTION_OBJECTS SET DESCR = @User_Descr WHERE ID_COLLECTION=" & ID_RT_COLLECTION
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("UpdateCollection", "SQL:" & lcSQLCom)

            lcSQLiteCommand.Parameters.AddWithValue("@User_Descr", User_Descr)
            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery
            ' Zero affected rows means no collection has this ID. That case is reported as
            ' enDbDataError, not raised as an exception.
            If lcRecordCount > 0 Then

                Ins2Log("UpdateCollection", "Procedure Ok")
                Return enResultUpdateCollection.enNoError
            Else
                Return enResultUpdateCollection.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("UpdateCollection", ex.ToString())
            Return enResultUpdateCollection.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' This overload is chosen when the second argument is an Integer. It stores the object count
    ''' that InsertCollection4System set to 0 and reports a missing collection the same way as the
    ''' description overload.
    ''' </summary>
    Public Function UpdateCollection(ByVal ID_RT_COLLECTION As Integer, _
                                     ByVal NumObj As Integer) As enResultUpdateCollection
        Try
            Ins2Log("UpdateCollection", "========= Start procedure =========")
            Dim lcSQLiteCommand As New SQLite.SQLiteCommand


            Dim lcRecordCount As Integer
            Dim lcSQLCom As String

            lcSQLCom = "UPDATE RT_COLLECTION_OBJECTS SET NUM_OBJ = @NUM_OBJ WHERE ID_COLLECTION=" & ID_RT_COLLECTION
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("UpdateCollection", "SQL:" & lcSQLCom)

            lcSQLiteCommand.Parameters.AddWithValue("@NUM_OBJ", NumObj)
            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery
            If lcRecordCount > 0 Then

                Ins2Log("UpdateCollection", "Procedure Ok")
                Return enResultUpdateCollection.enNoError
            Else
                Return enResultUpdateCollection.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("UpdateCollection", ex.ToString())
            Return enResultUpdateCollection.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' List Collection_objects
    ''' </summary>
    ''' <param name="ID_RT_SYSTEM"></param>
    ''' <param name="DS_out"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListCollection(ByVal ID_RT_SYSTEM As Integer, _
                                   ByRef DS_out As DataSet) As enResultListCollection
        ' Reads the collections of one project system in PROGRESSIVE order and returns them to the
        ' caller through DS_out.
        Try


            Dim lcSQLiteCommand As New SQLite.SQLiteCommand
            Dim lcSqlDataAdapter As New SQLite.SQLiteDataAdapter
            Dim lcDataTable As DataTable

            Ins2Log("ListCollection", "========= Start procedure =========")
            Dim lcRecordCount As Integer
            Dim lcSQLCom As String

            lcSQLCom = "SELECT * FROM RT_COLLECTION_OBJECTS WHERE ID_SYSTEM=" & ID_RT_SYSTEM & " ORDER BY PROGRESSIVE"
            Ins2Log("ListCollection", "SQL:" & lcSQLCom)

            ' DS_out is always replaced with a new DataSet before the query runs. If an exception
            ' follows, the caller receives this empty DataSet together with enGenericError.
            DS_out = New DataSet()
            If Me.lcTransactionInAction Then

                lcSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            End If
            lcDataTable = New DataTable
            lcDataTable.TableName = "COLLECTION_OBJECTS"

            lcSQLiteCommand.CommandText = lcSQLCom
            lcSqlDataAdapter.SelectCommand = lcSQLiteCommand
            lcSqlDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSqlDataAdapter.Fill(lcDataTable)

            Ins2Log("ListCollection", "Recordcount:" & lcRecordCount)

            ' The COLLECTION_OBJECTS table is added only when it has rows. An empty result is
            ' therefore enNoError with DS_out.Tables.Count = 0, and callers must check the count
            ' before indexing the table.
            If lcRecordCount > 0 Then
                DS_out.Tables.Add(lcDataTable)
            End If

            Return enResultListCollection.enNoError

        Catch ex As Exception
            'Gestione errore
            Ins2Log("ListCollection", ex.ToString())
            Return enResultListCollection.enGenericError

        End Try
    End Function

    ''' <summary>
    ''' Change note descriptor and light zone group
    ''' </summary>
    ''' <param name="ID_RT_Group"></param>
    ''' <param name="User_Descr"></param>
    ''' <param name="Is_Light_zone"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateGroup(ByVal ID_RT_Group As Integer, _
                                ByVal ID_RT_Bus As Integer, _
                                ByVal User_Descr As String, _
                                ByVal Is_Light_zone As Boolean?) As enResultUpdateGroup
        ' Builds the SET clause from the fields the caller supplied, so one call can change the
        ' description, the light-zone flag, or both.
        Try
            Ins2Log("UpdateGroup", "========= Start procedure =========")

            Dim tmp As String = ""
            Dim lcSQLiteCommand As New SQLite.SQLiteCommand

            ' An empty User_Descr leaves DESCR unchanged. In Visual Basic, Nothing <> "" is False,
            ' so Nothing is handled like an empty string.
            If User_Descr <> "" Then
                tmp &= " DESCR = @Descr "
            End If
            If Is_Light_zone.HasValue Then
                ' Example: User_Descr "Kitchen" with Is_Light_zone True gives " DESCR = @Descr  ,
                ' is_light_zone = @is_light_zone ", and with Is_Light_zone Nothing only the DESCR
                ' part remains. With neither supplied tmp stays empty, the statement reads UPDATE
                ' RT_GROUP SET  WHERE ..., SQLite rejects it, and the catch returns
                ' enGenericError.
                If tmp <> "" Then tmp &= " , "
                tmp &= " is_light_zone = @is_light_zone "
            End If

            Dim lcRecordCount As Integer
            Dim lcSQLCom As String

            ' InsertCollection4System copies catalogue ID_GROUP values unchanged for each
            ' automation system, so ID_GROUP alone can match rows of several systems; ID_BUS
            ' narrows the match.
            lcSQLCom = "UPDATE RT_GROUP SET " & tmp & " WHERE ID_GROUP=" & ID_RT_Group & " AND ID_BUS=" & ID_RT_Bus
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("UpdateGroup", "SQL:" & lcSQLCom)
            ' Parameters are bound under the same conditions as the SET fragments, so each
            ' placeholder in the text has a value.
            If User_Descr <> "" Then
                lcSQLiteCommand.Parameters.AddWithValue("@Descr", User_Descr)
            End If
            If Is_Light_zone.HasValue Then
                lcSQLiteCommand.Parameters.AddWithValue("@is_light_zone", Is_Light_zone)
            End If

            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery
            If lcRecordCount > 0 Then

                Ins2Log("UpdateGroup", "Procedure Ok")
                Return enResultUpdateGroup.enNoError
            Else
                Return enResultUpdateGroup.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("UpdateGroup", ex.ToString())
            Return enResultUpdateGroup.enGenericError
        End Try
    End Function

#End Region


#Region " Room management "

    ''' <summary>
    ''' Inserts a new room and returns its key to the caller through the ByRef ID_RT_ROOM. The key
    ''' used is whatever value ID_RT_ROOM holds after GetNewIndex.
    ''' </summary>
    Public Function SetNewRoom(ByVal ROOM_TYPE As Integer, _
                               ByVal ROOM_TYPE_DESCR As String, _
                               ByVal ROOM_USER_DESCR As String, _
                               ByVal ROOM_FLOOR As Integer, _
                               ByVal ROOM_FLOOR_DESCR As String, _
                               ByRef ID_RT_ROOM As Integer, _
                               ByVal FIXED_ROW As Integer) As SqlConnector.enResultSetNewRoom
        Try
            Ins2Log("SetNewRoom", "========= Start procedure =========")


            Dim lcRecordCount As Integer
            Dim lcSQLiteCommand As SQLite.SQLiteCommand

            'carico l'ID_RT_ROOM 
            lcRecordCount = (Me.GetNewIndex("RT_COLLECTION_ROOM", "ID_ROOM", ID_RT_ROOM))

            ' A zero return from GetNewIndex ends the method with enNoData before any insert runs.
            If lcRecordCount = 0 Then
                Return enResultSetNewRoom.enNoData
            End If


            lcSQLiteCommand = New SQLite.SQLiteCommand

            Dim lcSQLCom As String
            lcSQLCom = "INSERT INTO RT_COLLECTION_ROOM (ID_ROOM,ROOM_TYPE,ROOM_TYPE_DESCR,ROOM_USER_DESCR,ROOM_FLOOR,ROOM_FLOOR_DESCR,FIXED_ROW) VALUES(@ID_ROOM,@ROOM_TYPE,@ROOM_TYPE_DESCR,@ROOM_USER_DESCR,@ROOM_FLOOR,@ROOM_FLOOR_DESCR,@FIXED_ROW)"
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("SetNewRoom", "SQL:" & lcSQLCom)

            lcSQLiteCommand.Parameters.AddWithValue("@ID_ROOM", ID_RT_ROOM)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_TYPE", ROOM_TYPE)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_TYPE_DESCR", ROOM_TYPE_DESCR)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_USER_DESCR", ROOM_USER_DESCR)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_FLOOR", ROOM_FLOOR)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_FLOOR_DESCR", ROOM_FLOOR_DESCR)
            ' FIXED_ROW is written only here; UpdateRoom leaves it unchanged.
            lcSQLiteCommand.Parameters.AddWithValue("@FIXED_ROW", FIXED_ROW)
            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery
            If lcRecordCount > 0 Then
                Ins2Log("SetNewRoom", "Procedure Ok")
                Return enResultSetNewRoom.enNoError
            Else
                Return enResultSetNewRoom.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("SetNewRoom", ex.ToString())
            Return enResultSetNewRoom.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all five descriptive room columns at once, so callers must pass the current
    ''' values for fields they do not mean to change. The initial count of 1 is always replaced by
    ''' the ExecuteNonQuery result.
    ''' </summary>
    Public Function UpdateRoom(ByVal ID_RT_ROOM As Integer, _
                          ByVal ROOM_TYPE As Integer, _
                          ByVal ROOM_TYPE_DESCR As String, _
                          ByVal ROOM_USER_DESCR As String, _
                          ByVal ROOM_FLOOR As Integer, _
                          ByVal ROOM_FLOOR_DESCR As String) As SqlConnector.enResultUpdateRoom
        Try
            Dim lcRecordCount As Integer = 1
            Ins2Log("UpdateRoom", "========= Start procedure =========")

            Dim lcSQLiteCommand As New SQLite.SQLiteCommand

            Dim lcSQLCom As String

            lcSQLCom = "UPDATE RT_COLLECTION_ROOM SET ROOM_TYPE=@ROOM_TYPE,ROOM_TYPE_DESCR=@ROOM_TYPE_DESCR,ROOM_USER_DESCR=@ROOM_USER_DESCR,ROOM_FLOOR=@ROOM_FLOOR,ROOM_FLOOR_DESCR=@ROOM_FLOOR_DESCR WHERE ID_ROOM= " & ID_RT_ROOM
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("UpdateRoom", "SQL:" & lcSQLCom)

            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_TYPE", ROOM_TYPE)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_TYPE_DESCR", ROOM_TYPE_DESCR)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_USER_DESCR", ROOM_USER_DESCR)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_FLOOR", ROOM_FLOOR)
            lcSQLiteCommand.Parameters.AddWithValue("@ROOM_FLOOR_DESCR", ROOM_FLOOR_DESCR)
            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery
            ' Zero affected rows means no room has ID_RT_ROOM and yields enDbDataError.
            If lcRecordCount > 0 Then
                Ins2Log("UpdateRoom", "Procedure Ok")
                Return enResultUpdateRoom.enNoError
            Else
                Return enResultUpdateRoom.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("UpdateRoom", ex.ToString())
            Return enResultUpdateRoom.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Moves every device and object from one room to another by rewriting ID_ROOM, first in
    ''' RT_DEVICE and then in RT_OBJECT. Neither count is checked, so the method returns enNoError
    ''' even when no rows were in the old room.
    ''' </summary>
    Public Function UpdateRoom4Device_KO(ByVal ID_RT_ROOM_OLD As Integer, _
                    ByVal ID_RT_ROOM_NEW As Integer) As SqlConnector.enResultUpdateRoom4Device_KO
        Try
            Dim lcRecordCount As Integer = 1
            Ins2Log("UpdateRoom4Device_KO", "========= Start procedure =========")

            Dim lcSQLiteCommand As New SQLite.SQLiteCommand

            Dim lcSQLCom As String

            lcSQLCom = "UPDATE RT_DEVICE SET ID_ROOM=@ID_ROOM WHERE ID_ROOM= " & ID_RT_ROOM_OLD
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("UpdateRoom4Device_KO", "SQL:" & lcSQLCom)

            lcSQLiteCommand.Parameters.AddWithValue("@ID_ROOM", ID_RT_ROOM_NEW)
            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery

            ' The command object is reused for the second update with new text. If this statement
            ' throws, the RT_DEVICE update above has already run, and the method returns
            ' enGenericError.
            lcSQLCom = "UPDATE RT_OBJECT SET ID_ROOM=@ID_ROOM WHERE ID_ROOM= " & ID_RT_ROOM_OLD
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("UpdateRoom4Device_KO", "SQL:" & lcSQLCom)

            lcSQLiteCommand.Parameters.AddWithValue("@ID_ROOM", ID_RT_ROOM_NEW)
            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery


            Ins2Log("UpdateRoom4Device_KO", "Procedure Ok")
            Return enResultUpdateRoom4Device_KO.enNoError

        Catch ex As Exception
            Ins2Log("UpdateRoom4Device_KO", ex.ToString())
            Return enResultUpdateRoom4Device_KO.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Removes only the RT_COLLECTION_ROOM row. RT_DEVICE and RT_OBJECT rows that still carry this
    ''' ID_ROOM are left as they are; UpdateRoom4Device_KO is the method here that moves them to
    ''' another room.
    ''' </summary>
    Public Function DeleteRoom(ByVal ID_RT_ROOM As Integer) As enDeleteRoom
        Try
            Ins2Log("DeleteRoom", "========= Start procedure =========")


            Dim lcRecordCount As Integer
            Dim lcSQLCom As String
            Dim lcSQLiteCommand As New SQLite.SQLiteCommand

            ' The delete joins the active project transaction when one is open.
            If Me.lcTransactionInAction Then

                lcSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            End If

            lcSQLCom = "DELETE FROM  RT_COLLECTION_ROOM WHERE ID_ROOM = " & ID_RT_ROOM
            lcSQLiteCommand.CommandText = lcSQLCom
            Ins2Log("DeleteRoom", "SQL:" & lcSQLCom)

            lcSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            lcRecordCount = lcSQLiteCommand.ExecuteNonQuery

            ' A missing room is reported as enNoData here, whereas the room and collection update
            ' methods report the same case as enDbDataError.
            If lcRecordCount <= 0 Then
                Return enDeleteRoom.enNoData
            End If


            Return enDeleteRoom.enNoError

        Catch ex As Exception

            Ins2Log("DeleteRoom", ex.ToString())
            Return enDeleteRoom.enGenericError

        End Try
    End Function

#End Region

End Class
