' Reads and updates the project's SQLite database through the shared connection
' lcSQLiteConnectionPrj. It covers bus-interface associations, bus interface addresses, a
' multi-table installation snapshot, the XML revision counter and history, and bus and interface
' lookups filtered by bus level. Each method builds its own SQLiteCommand, and most attach the
' shared lcSQLiteTransaction when lcTransactionInAction is True. Read methods fill DataTables with
' a SQLiteDataAdapter and return them inside a new DataSet assigned to the ByRef DS_out. Every
' method catches its exceptions, writes them through Ins2Log, and reports failure only through its
' return value.
Imports System
Imports System.Data
Imports CalraVia.Magrathea

Partial Public Class SqlConnector

#Region "Variables"
    
#End Region

    ''' <summary>
    ''' Re-points an existing RT_AS_BUS_INTERFACE row to a new output bus. The row is found by the
    ''' triple (ID_RT_OBJECT, KEY_OBJECT, ID_BUS_IN). The method never inserts: for keys 5, 1, 3
    ''' with no matching row, ExecuteNonQuery returns 0 and the result is False. A False result is
    ''' also returned after an exception, so callers cannot tell "no such row" from a database error
    ''' except through the log.
    ''' </summary>
    Public Function SetRT_AS_BUS_INTERFACE(ByVal ID_RT_OBJECT As Integer, ByVal KEY_OBJECT As Integer, ByVal ID_BUS_IN As Integer, ByVal ID_BUS_OUT As Integer) As Boolean
        Try
            Ins2Log("SetRT_AS_BUS_INTERFACE", "========= Start procedure =========")

            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            ' Enlisting in the open transaction makes this update commit or roll back together
            ' with the caller's other work on the same connection.
            If lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            objSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj

            ' The three Integer keys are formatted directly into the WHERE text, and only the new
            ' value is bound as @ID_BUS_OUT. The SQL written to the log therefore shows the keys
            ' but not the bus being assigned.
            Dim lcSQL As String = "UPDATE RT_AS_BUS_INTERFACE SET ID_BUS_OUT=@ID_BUS_OUT WHERE ID_RT_OBJECT= " & ID_RT_OBJECT & " AND KEY_OBJECT= " & KEY_OBJECT & " AND ID_BUS_IN= " & ID_BUS_IN

            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("SetRT_AS_BUS_INTERFACE", "SQL:" & lcSQL)
            objSQLiteCommand.Parameters.AddWithValue("@ID_BUS_OUT", ID_BUS_OUT)

            Dim lcCount As Integer = objSQLiteCommand.ExecuteNonQuery()
            ' A zero count means nothing matched. It returns early, so "Procedure Ok" is logged
            ' only when at least one row was changed.
            If lcCount <= 0 Then
                Return False
            End If

            Ins2Log("SetRT_AS_BUS_INTERFACE", "Procedure Ok")
            Return True

        Catch ex As Exception
            Ins2Log("SetRT_AS_BUS_INTERFACE", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores Interface_Address on the RT_BUS row whose ID_BUS equals ID_RT_BUS. It returns False
    ''' when no bus has that id or when the update throws. Like SetRT_AS_BUS_INTERFACE, it only
    ''' updates an existing row and never creates one.
    ''' </summary>
    Public Function ResultUpdateInterface_Address4BUS(ByVal ID_RT_BUS As Integer, ByVal Interface_Address As String) As Boolean
        Try
            Ins2Log("ResultUpdateInterface_Address4BUS", "========= Start procedure =========")

            Dim objSQLiteCommand As New SQLite.SQLiteCommand
            ' aggiorno il Campo interface_address
            Dim lcSQL As String = "UPDATE RT_BUS SET Interface_Address = @Interface_Address WHERE ID_BUS=" & ID_RT_BUS
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("ResultUpdateInterface_Address4BUS", "SQL:" & lcSQL)

            ' The address is bound as a parameter, so characters such as quotes inside it reach
            ' the column unchanged instead of altering the statement text.
            objSQLiteCommand.Parameters.AddWithValue("@Interface_Address", Interface_Address)
            objSQLiteCommand.Connection = Me.lcSQLiteConnectionPrj
            Dim lcCount As Integer = objSQLiteCommand.ExecuteNonQuery()
            If lcCount <= 0 Then
                Return False
            End If

            Ins2Log("ResultUpdateInterface_Address4BUS", "Procedure Ok")
            Return True

        Catch ex As Exception
            Ins2Log("ResultUpdateInterface_Address4BUS", ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Result codes for GetRT_AS_BUS_INTERFACE. enNoError means the table was attached with at
    ''' least one row, enNoData means the query succeeded but returned nothing, and enGenericError
    ''' means an exception was logged.
    ''' </summary>
    Public Enum enGetRT_AS_BUS_INTERFACE
        enNoError = 0
        enGenericError = 1
        enNoData = 2
        enLibNotinitialize = 3
    End Enum

    ''' <summary>
    ''' Returns every RT_AS_BUS_INTERFACE row in a table of the same name. DS_out is replaced with a
    ''' new DataSet before the query runs. On enNoData or enGenericError, DS_out therefore holds no
    ''' tables, so callers must check the result before reading
    ''' DS_out.Tables("RT_AS_BUS_INTERFACE").
    ''' </summary>
    Public Function GetRT_AS_BUS_INTERFACE(ByRef DS_out As DataSet) As enGetRT_AS_BUS_INTERFACE
        Try
            Dim lcSQL As String = ""

            Dim lcBool As Boolean = False
            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetRT_AS_BUS_INTERFACE", "========= Start procedure =========")

            Dim lcFilter As String = ""

            lcSQL = "SELECT * FROM RT_AS_BUS_INTERFACE "

            Ins2Log("GetRT_AS_BUS_INTERFACE", "LIST_BUS SQL:" & lcSQL)

            ' Whatever DataSet the caller passed in is discarded here, not cleared or merged.
            DS_out = New DataSet

            Dim DT_out As New DataTable
            DT_out.TableName = "RT_AS_BUS_INTERFACE"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            ' Fill returns the number of rows added to DT_out. That count alone decides between
            ' enNoError and enNoData below.
            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("GetRT_AS_BUS_INTERFACE", "Recordcount:" & lcCount)

            ' The table is attached only when it holds rows, so an enNoError result always comes
            ' with exactly one table in DS_out.
            If lcCount > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("GetRT_AS_BUS_INTERFACE", "Procedure Ok")
                Return enGetRT_AS_BUS_INTERFACE.enNoError
            End If
            Return enGetRT_AS_BUS_INTERFACE.enNoData

        Catch ex As Exception
            Ins2Log("GetDevice4Catalogue", ex.ToString)
            Return enGetRT_AS_BUS_INTERFACE.enGenericError
        End Try
    End Function

#Region "XML trasmession"
    Public Enum enLoadInstallation
        enNoError = 0
        enGenericError = 1
        enNoData = 2
    End Enum
    ''' <summary>
    ''' Builds one DataSet snapshot of twelve installation tables, each loaded into a DataTable
    ''' named after its source. A table is added only when it has rows, so callers must look tables
    ''' up by name and test for them, not by position. For example, if RT_SYSTEM is empty, Tables(1)
    ''' is RT_COLLECTION_OBJECTS. A failure in any query skips the remaining ones, returns
    ''' enGenericError and leaves DS_out with only the tables loaded so far. These reads do not
    ''' attach lcSQLiteTransaction.
    ''' </summary>
    Public Function LoadInstallation(ByRef DS_out As DataSet) As enLoadInstallation
        Try
            Ins2Log("LoadInstallation", "========= Start procedure =========")
            ' A single command and adapter are reused for all twelve queries. Each block
            ' overwrites CommandText and re-assigns SelectCommand and Connection before filling,
            ' so no state carries over between blocks.
            Dim objSQLiteCommand As New SQLite.SQLiteCommand
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            DS_out = New DataSet
            Dim DT_out As DataTable
            Dim Count As Integer
            ' TAVOLA RT_BUS********************************************************************************************
            Dim lcSQL As String = "SELECT * FROM RT_BUS "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            ' A fresh DataTable is required for every block. DataSet.Tables.Add throws if a table
            ' already belongs to a DataSet, and refilling the previous table would mix the two
            ' result sets' columns.
            DT_out = New DataTable
            ' This TableName is the key callers use to find the rows in DS_out.Tables.
            DT_out.TableName = "RT_BUS"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            ' Empty source tables are left out of the DataSet entirely. "Procedure Ok" is logged
            ' once for each table that was attached, not once for the whole method.
            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_SYSTEM********************************************************************************************
            lcSQL = "SELECT * FROM RT_SYSTEM "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            ' RT_SYSTEM rows are loaded unfiltered. GetInterfacebyBus joins this table through
            ' id_system and id_bus.
            DT_out.TableName = "RT_SYSTEM"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_OBJECT GROUP********************************************************************************************
            lcSQL = "SELECT * FROM RT_COLLECTION_OBJECTS "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            ' Loaded under its own table name RT_COLLECTION_OBJECTS, whatever the heading above
            ' says.
            DT_out.TableName = "RT_COLLECTION_OBJECTS"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_GROUP********************************************************************************************
            lcSQL = "SELECT * FROM RT_GROUP "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_GROUP"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_DEVICE********************************************************************************************
            lcSQL = "SELECT * FROM RT_DEVICE "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_DEVICE"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_DEVICE_STATE********************************************************************************************
            lcSQL = "SELECT * FROM RT_DEVICE_STATE "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_DEVICE_STATE"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_DEVICE_CONF********************************************************************************************
            lcSQL = "SELECT * FROM RT_DEVICE_CONF "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_DEVICE_CONF"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_OBJECT ********************************************************************************************
            ' select che lega gli object ai device in RT_AS_KO_DEVICE
            lcSQL = "SELECT RT_OBJECT.id_rt_object, RT_OBJECT.key_object, RT_OBJECT.user_descr, RT_OBJECT.id_collection, RT_OBJECT.progressive, RT_OBJECT.esistenza, RT_OBJECT.id_room, RT_OBJECT.slot, RT_OBJECT.slot_size, RT_OBJECT.config_mode, RT_OBJECT.id_conv_rule, RT_OBJECT.nr_id, RT_OBJECT.disable, RT_AS_KO_DEVICE.id_rt_device, RT_DEVICE.id_device FROM RT_AS_KO_DEVICE INNER JOIN RT_OBJECT ON RT_AS_KO_DEVICE.id_rt_object = RT_OBJECT.id_rt_object INNER JOIN RT_DEVICE ON RT_AS_KO_DEVICE.id_rt_device = RT_DEVICE.id_rt_device"
            ' This table is not a plain copy of RT_OBJECT. The inner joins through RT_AS_KO_DEVICE
            ' and RT_DEVICE emit one row per object-device link. An object linked to two devices
            ' appears twice, and an object with no link, or whose linked device row is missing,
            ' does not appear at all.
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            ' Published under the name RT_OBJECT although it carries thirteen RT_OBJECT columns
            ' plus id_rt_device and id_device from the join. Consumers expecting the full
            ' RT_OBJECT column set will not find it here.
            DT_out.TableName = "RT_OBJECT"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_OBJECT_STATE********************************************************************************************
            lcSQL = "SELECT * FROM RT_OBJECT_STATE "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_OBJECT_STATE"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_OBJECT_CONF********************************************************************************************
            lcSQL = "SELECT * FROM RT_OBJECT_CONF "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_OBJECT_CONF"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_COLLECTION_ROOM********************************************************************************************
            lcSQL = "SELECT * FROM RT_COLLECTION_ROOM "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_COLLECTION_ROOM"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' TAVOLA RT_COLLECTION_BOX********************************************************************************************
            lcSQL = "SELECT * FROM RT_COLLECTION_BOX "
            objSQLiteCommand.CommandText = lcSQL
            Ins2Log("LoadInstallation", "SQL:" & lcSQL)

            DT_out = New DataTable
            DT_out.TableName = "RT_COLLECTION_BOX"
            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand
            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj
            Count = objSQLiteDataAdapter.Fill(DT_out)
            Ins2Log("LoadInstallation", "Recordcount:" & Count)


            If Count > 0 Then
                DS_out.Tables.Add(DT_out)
                Ins2Log("LoadInstallation", "Procedure Ok")
            End If

            ' Reached once all twelve queries have run, however many tables were attached. An
            ' installation with every table empty still yields enNoError and a DataSet with zero
            ' tables.
            Return enLoadInstallation.enNoError

        Catch ex As Exception
            Ins2Log("LoadInstallation", ex.ToString)
            Return enLoadInstallation.enGenericError
        End Try

    End Function

#End Region

#Region "Revision Counter"
    ''' <summary>
    ''' Writes the highest REVISION_COUNTER in RT_XML_DATA into Revision, or 0 when the table has no
    ''' counter value. Revision is not assigned before the query runs, so if the fill throws, it
    ''' keeps the caller's value and the method returns False. An empty table is not an error: it
    ''' sets 0 and returns True.
    ''' </summary>
    Public Function GetRevision_Counter(ByRef Revision As Integer) As Boolean
        Try
            Dim objSQLiteCommand As New SQLite.SQLiteCommand
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetRevision_Counter", "========= Start procedure =========")

            ' MAX without GROUP BY always yields exactly one row, and its value is NULL when
            ' RT_XML_DATA is empty. The IsDBNull branch therefore handles the empty case, and the
            ' zero-count branches below are only fallbacks. For counters 3, 7 and 5 the result is
            ' 7.
            Dim lcSQL As String = "SELECT MAX(REVISION_COUNTER) AS REVISION FROM RT_XML_DATA"

            Ins2Log("GetREVISION_COUNTER", "SQL:" & lcSQL)

            ' Attaching the open transaction lets this read run inside the same transaction as the
            ' caller's pending writes on this connection.
            If Me.lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            Dim DT_out As New DataTable
            DT_out.TableName = "REVISION_COUNTER"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("GetRevision_Counter", "Recordcount:" & lcCount)

            If lcCount > 0 Then

                If DT_out.Rows.Count > 0 Then
                    ' The aggregate returns a single row, so the loop body runs once. If there
                    ' were several rows, the last one would set Revision.
                    For Each lcItem In DT_out.Rows
                        If IsDBNull(lcItem.Item("REVISION")) Then
                            Revision = 0
                        Else
                            ' The value is narrowed to Integer on assignment. A stored counter
                            ' outside the Integer range throws here, and the method reports False.
                            Revision = lcItem.Item("REVISION")
                        End If
                    Next
                Else
                    Revision = 0
                End If
            Else
                Revision = 0
            End If

            Return True

        Catch ex As Exception
            Ins2Log("GetRevision_Counter", ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns every RT_XML_DATA row in ascending REVISION_COUNTER order, in a table named
    ''' REVISION_HISTORY. Unlike LoadInstallation, the table is added even when empty, so a True
    ''' result guarantees DS_out.Tables(0) exists. The relative order of rows sharing a counter
    ''' value is not fixed by the query.
    ''' </summary>
    Public Function GetRevision_History(ByRef DS_out As DataSet) As Boolean
        Try
            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetRevision_History", "========= Start procedure =========")
            Dim lcSQL As String = "SELECT * FROM RT_XML_DATA ORDER BY REVISION_COUNTER"
            Ins2Log("GetRevision_History", "SQL:" & lcSQL)

            If Me.lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            DS_out = New DataSet

            Dim DT_out As New DataTable
            DT_out.TableName = "REVISION_HISTORY"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("GetRevision_History", "Recordcount:" & lcCount)

            DS_out.Tables.Add(DT_out)
            Return True

        Catch ex As Exception
            Ins2Log("GetRevision_History", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns all room-collection rows in a table named COLLECTION_ROOMS. SQLite table names are
    ''' case-insensitive, so RT_Collection_Room here is the same table LoadInstallation reads as
    ''' RT_COLLECTION_ROOM. The table is added even with zero rows, so True always comes with
    ''' Tables(0) present.
    ''' </summary>
    Public Function GetCollection_Rooms(ByVal WhichType As enXMLType, ByRef DS_out As DataSet) As Boolean
        Try

            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetCollection_Rooms", "========= Start procedure =========")
            Dim lcSQL As String

            If WhichType = enXMLType.XML_L2 Then
                lcSQL = "SELECT * FROM RT_Collection_Room"
            Else
                lcSQL = "SELECT * FROM RT_Collection_Room"
            End If


            Ins2Log("GetCollection_Rooms", "SQL:" & lcSQL)

            If Me.lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            DS_out = New DataSet

            Dim DT_out As New DataTable
            DT_out.TableName = "COLLECTION_ROOMS"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("GetCollection_Rooms", "Recordcount:" & lcCount)

            DS_out.Tables.Add(DT_out)
            Return True

        Catch ex As Exception
            Ins2Log("GetCollection_Rooms", ex.ToString)
            Return False
        End Try
    End Function

#End Region

#Region "Interface"

    ''' <summary>
    ''' Lists buses taking part in interfaces whose level-2 side is the output bus. The branch
    ''' chosen by WhichType decides which side of the association is returned. Rows come one per
    ''' association, not one per bus: a bus used by three interface rows appears three times. The
    ''' table is named BUS4INTERFACE and is added even when empty.
    ''' </summary>
    Public Function Getbus4Interface(ByVal WhichType As enXMLType, ByRef DS_out As DataSet) As Boolean
        Try

            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("Getbus4Interface", "========= Start procedure =========")
            Dim lcSQL As String

            If WhichType = enXMLType.XML_L2 Then

                ' For XML_L2, RT_BUS is joined on ID_BUS_OUT and filtered to level 2, while the
                ' selected RT_BUS_1 is joined on ID_BUS_IN. The result is the input buses of
                ' interfaces that lead into a level-2 bus. For example, an association 7 to 2,
                ' with bus 2 at level 2, yields bus 7.
                lcSQL = "SELECT RT_BUS_1.ID_BUS, RT_BUS_1.LEVEL, RT_BUS_1.BUS_TYPE, RT_BUS_1.DESCR FROM (RT_AS_BUS_INTERFACE INNER JOIN RT_BUS ON RT_AS_BUS_INTERFACE.ID_BUS_OUT = RT_BUS.ID_BUS) INNER JOIN RT_BUS AS RT_BUS_1 ON RT_AS_BUS_INTERFACE.ID_BUS_IN = RT_BUS_1.ID_BUS WHERE RT_BUS.LEVEL = 2 ORDER BY RT_BUS_1.ID_BUS"

            Else
                ' For any other WhichType, the aliases are swapped. RT_BUS_1 is the output bus and
                ' is itself filtered to level 2, so the same association 7 to 2 yields bus 2
                ' instead of bus 7.
                lcSQL = "SELECT RT_BUS_1.id_bus, RT_BUS_1.level, RT_BUS_1.bus_type, RT_BUS_1.descr FROM RT_BUS INNER JOIN RT_AS_BUS_INTERFACE ON RT_BUS.id_bus = RT_AS_BUS_INTERFACE.id_bus_in INNER JOIN RT_BUS RT_BUS_1 ON RT_AS_BUS_INTERFACE.id_bus_out = RT_BUS_1.id_bus  WHERE(RT_BUS_1.level = 2) " & _
                        " ORDER BY RT_BUS_1.id_bus"
            End If

            Ins2Log("Getbus4Interface", "SQL:" & lcSQL)

            If Me.lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            DS_out = New DataSet

            Dim DT_out As New DataTable
            DT_out.TableName = "BUS4INTERFACE"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("Getbus4Interface", "Recordcount:" & lcCount)

            DS_out.Tables.Add(DT_out)
            Return True

        Catch ex As Exception
            Ins2Log("Getbus4Interface", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the associations whose input bus is ID_RT_BUS and whose output bus is level 2. Each
    ''' row carries the object's description, room and nr_id, and the level column is therefore
    ''' always 2. Inner joins drop any association whose output bus or object row is missing. The
    ''' table is named RT_AS_BUS_INTERFACE and is added even when empty.
    ''' </summary>
    Public Function GetInterface(ByVal ID_RT_BUS As Integer, ByRef DS_out As DataSet) As Boolean
        Try

            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetInterface", "========= Start procedure =========")
            Dim lcSQL As String = "SELECT RT_AS_BUS_INTERFACE.id_rt_object, RT_AS_BUS_INTERFACE.key_object, RT_AS_BUS_INTERFACE.id_bus_in, RT_AS_BUS_INTERFACE.id_bus_out, RT_OBJECT.user_descr, RT_BUS.level, RT_OBJECT.id_room, RT_OBJECT.nr_id FROM  RT_AS_BUS_INTERFACE INNER JOIN RT_BUS ON RT_AS_BUS_INTERFACE.id_bus_out = RT_BUS.id_bus INNER JOIN RT_OBJECT ON RT_AS_BUS_INTERFACE.id_rt_object = RT_OBJECT.id_rt_object WHERE(RT_BUS.level = 2) And  (RT_AS_BUS_INTERFACE.id_bus_in = " & ID_RT_BUS & ")"

            Ins2Log("Getbus4Interface", "SQL:" & lcSQL)

            If Me.lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            DS_out = New DataSet

            Dim DT_out As New DataTable
            DT_out.TableName = "RT_AS_BUS_INTERFACE"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("GetInterface", "Recordcount:" & lcCount)

            DS_out.Tables.Add(DT_out)
            Return True

        Catch ex As Exception
            Ins2Log("GetInterface", ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Splits RT_BUS by level. XML_L2 receives levels up to 2, and every other enXMLType receives
    ''' levels 3 and above, so with buses at levels 1, 2 and 3 the first call gets two rows and the
    ''' second gets one. Rows whose LEVEL is NULL satisfy neither comparison and are never returned.
    ''' </summary>
    Public Function GetBus(ByVal WhichType As enXMLType, ByRef DS_out As DataSet) As Boolean
        Try

            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("Getbus", "========= Start procedure =========")
            Dim lcSQL As String

            If WhichType = enXMLType.XML_L2 Then
                ' Level 2 is included on this side of the split, matching the level-2 filter used
                ' by the interface queries above.
                lcSQL = "SELECT * FROM RT_BUS WHERE LEVEL <=2"

            Else
                lcSQL = "SELECT * FROM RT_BUS WHERE LEVEL >=3"
            End If


            Ins2Log("Getbus", "SQL:" & lcSQL)

            If Me.lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            DS_out = New DataSet

            Dim DT_out As New DataTable
            DT_out.TableName = "RT_BUS"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("Getbus", "Recordcount:" & lcCount)

            DS_out.Tables.Add(DT_out)
            Return True

        Catch ex As Exception
            Ins2Log("Getbus", ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the associations whose input bus is ID_BUS, without the level-2 filter used by
    ''' GetInterface. Each row is enriched through the chain object, collection, system, bus.
    ''' ID_APARTMENT_IN comes from the bus that owns the object's system, which is not necessarily
    ''' id_bus_in. Inner joins drop an association if any link in that chain is missing.
    ''' </summary>
    Public Function GetInterfacebyBus(ByVal ID_BUS As Integer, ByRef DS_out As DataSet) As Boolean
        Try

            Dim objSQLiteCommand As New SQLite.SQLiteCommand()
            Dim objSQLiteDataAdapter As New SQLite.SQLiteDataAdapter

            Ins2Log("GetInterfacebyBus", "========= Start procedure =========")
            ' The aliases ID_COLLECTION_IN, ID_SYSTEM_IN and ID_APARTMENT_IN become the DataTable
            ' column names that callers must use. The remaining columns keep their lowercase
            ' source names.
            Dim lcSQL As String = "SELECT RT_AS_BUS_INTERFACE.id_rt_object, RT_AS_BUS_INTERFACE.key_object, RT_AS_BUS_INTERFACE.id_bus_in, RT_AS_BUS_INTERFACE.id_bus_out, RT_COLLECTION_OBJECTS.id_collection AS ID_COLLECTION_IN, RT_SYSTEM.id_system AS ID_SYSTEM_IN, RT_BUS.id_apartment AS ID_APARTMENT_IN, " & _
                      " RT_OBJECT.user_descr, RT_OBJECT.id_room, RT_OBJECT.nr_id FROM RT_AS_BUS_INTERFACE INNER JOIN RT_OBJECT ON RT_AS_BUS_INTERFACE.id_rt_object = RT_OBJECT.id_rt_object INNER JOIN RT_COLLECTION_OBJECTS ON RT_OBJECT.id_collection = RT_COLLECTION_OBJECTS.id_collection INNER JOIN RT_SYSTEM ON RT_COLLECTION_OBJECTS.id_system = RT_SYSTEM.id_system INNER JOIN RT_BUS ON RT_SYSTEM.id_bus = RT_BUS.id_bus WHERE(RT_AS_BUS_INTERFACE.id_bus_in = " & ID_BUS & ")"

            Ins2Log("GetInterfacebyBus", "SQL:" & lcSQL)

            If Me.lcTransactionInAction = True Then objSQLiteCommand.Transaction = Me.lcSQLiteTransaction

            DS_out = New DataSet

            Dim DT_out As New DataTable
            DT_out.TableName = "INTERFACEBYBUS"

            objSQLiteCommand.CommandText = lcSQL
            objSQLiteDataAdapter.SelectCommand = objSQLiteCommand

            objSQLiteDataAdapter.SelectCommand.Connection = Me.lcSQLiteConnectionPrj

            Dim lcCount As Integer = objSQLiteDataAdapter.Fill(DT_out)

            Ins2Log("GetInterfacebyBus", "Recordcount:" & lcCount)

            ' The table INTERFACEBYBUS is added even when empty, so a True result always means
            ' Tables(0) exists, and False only means an exception was logged.
            DS_out.Tables.Add(DT_out)
            Return True

        Catch ex As Exception
            Ins2Log("GetInterfacebyBus", ex.ToString)
            Return False
        End Try
    End Function


#End Region


End Class
