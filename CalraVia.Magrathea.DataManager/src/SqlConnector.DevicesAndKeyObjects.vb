' Writes device and key-object configuration into the project SQLite database, and reads
' collection data from the catalogue database, as part of SqlConnector. Device updates touch
' RT_DEVICE and its RT_DEVICE_CONF rows. The full device update also deletes the device's key
' objects, found through RT_AS_KO_DEVICE, and rebuilds them through InsertNewKeyObject, which
' writes RT_OBJECT, the RT_AS_KO_DEVICE link and RT_OBJECT_CONF rows in that order. Most commands
' join lcSQLiteTransaction when lcTransactionInAction is True, so a caller's transaction can roll
' back a half-finished sequence; without one, steps already executed stay written when a later
' step fails. Every public method logs through Ins2Log, catches any exception and returns a
' generic-error result instead of throwing.
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports CalraVia.Logger
Imports CalraVia.Core.Asynch

Partial Public Class SqlConnector


#Region "API Update/Insert/Delete"

    ''' <summary>
    ''' Update Device
    ''' </summary>
    ''' <param name="ID_RT_Device"></param>
    ''' <param name="AID"></param>
    ''' <param name="User_Descr"></param>
    ''' <param name="ID_RT_Room"></param>
    ''' <param name="ID_RT_Box"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDevice(ByVal ID_RT_Device As Integer, ByVal AID As String, ByVal User_Descr As String, _
                                ByVal ID_RT_Room As Integer?, ByVal ID_RT_Box As Integer?) As enResultUpdateDevice

        ' Builds a partial SET list: aid and user_descr are always written, while id_room and
        ' id_box are written only when the nullable argument has a value. Passing Nothing
        ' therefore leaves the stored room or box unchanged rather than clearing it. A matching
        ' RT_DEVICE row is required, and the AID is then copied into RT_DEVICE_CONF.
        Try
            Dim RecordCount2Check As Integer
            Dim lcQuery As String
            Dim lcSql As String = ""

            Ins2Log("UpdateDevice", "========= Start procedure =========")


            Dim CMD_Update As New SQLiteCommand
            ' When a transaction is active the command joins it, so these writes commit or roll
            ' back together with the caller's other statements.
            If lcTransactionInAction = True Then CMD_Update.Transaction = lcSQLiteTransaction
            CMD_Update.Connection = lcSQLiteConnectionPrj

            ' lcSql is never empty after this line, so each of the separator checks that follow
            ' always adds a comma.
            lcSql = " aid = @aid "


            'SQL USER_DESCR
            If lcSql <> "" Then lcSql += ", "
            lcSql += " user_descr = @user_descr "

            'SQL ID_RT_Room
            If ID_RT_Room.HasValue Then
                If lcSql <> "" Then lcSql += ", "
                lcSql += " id_room = @id_room "
            End If

            'SQL ID_RT_Box
            If ID_RT_Box.HasValue Then
                If lcSql <> "" Then lcSql += ", "
                lcSql += " id_box = @id_box "
            End If

            ' Example: ID_RT_Room = 5 and ID_RT_Box = Nothing give "UPDATE RT_DEVICE SET aid =
            ' @aid , user_descr = @user_descr , id_room = @id_room WHERE (...)". The trailing
            ' space of the last fragment separates it from WHERE.
            lcQuery = "UPDATE RT_DEVICE SET " & lcSql & "WHERE (id_rt_device = @Original_id_rt_device)"
            CMD_Update.CommandText = lcQuery
            Ins2Log("UpdateDevice", "SQL:" & lcQuery)

            CMD_Update.Parameters.AddWithValue("@aid", AID)
            CMD_Update.Parameters.AddWithValue("@user_descr", User_Descr)
            ' Parameters are added under the same conditions as the SET fragments, so each
            ' placeholder in the text has a matching value.
            If ID_RT_Room.HasValue Then CMD_Update.Parameters.AddWithValue("@id_room", ID_RT_Room)
            If ID_RT_Box.HasValue Then CMD_Update.Parameters.AddWithValue("@id_box", ID_RT_Box)
            CMD_Update.Parameters.AddWithValue("@Original_id_rt_device", ID_RT_Device)

            ' ExecuteNonQuery returns the number of rows changed. Zero means no RT_DEVICE row has
            ' this id, and the method reports enDbDataError without touching RT_DEVICE_CONF.
            RecordCount2Check = CMD_Update.ExecuteNonQuery()
            If RecordCount2Check > 0 Then

                ' An empty AID still overwrites RT_DEVICE.aid above but skips the configuration
                ' copy. The same command object is reused, so the parameters added for the first
                ' statement remain in its collection.
                If AID <> "" Then
                    'AID is also defined in RT_DEVICE_CONF with Item_value field
                    lcQuery = "UPDATE RT_DEVICE_CONF SET Item_value = @Item_value WHERE (id_rt_device = @Original_id_rt_device) AND (Item_Conf=@item_conf)"
                    CMD_Update.CommandText = lcQuery
                    Ins2Log("InsertNewDevice", "SQL:" & lcQuery)

                    CMD_Update.Parameters.AddWithValue("@Original_id_rt_device", ID_RT_Device)
                    CMD_Update.Parameters.AddWithValue("@item_conf", "AID")
                    CMD_Update.Parameters.AddWithValue("@Item_value", AID)
                    RecordCount2Check = CMD_Update.ExecuteNonQuery()
                    ' The AID configuration row must already exist. If no row with Item_Conf 'AID'
                    ' matches, the result is enDbDataError, even though the RT_DEVICE change has
                    ' already been executed.
                    If RecordCount2Check <= 0 Then Return enResultUpdateDevice.enDbDataError
                End If

                Ins2Log("UpdateDevice", "Procedure Ok")
                Return enResultUpdateDevice.enNoError

            Else
                Return enResultUpdateDevice.enDbDataError
            End If

        Catch ex As Exception
            ' Exceptions, for example from a closed connection or a constraint violation, are
            ' logged and turned into enGenericError; nothing executed earlier is undone here.
            Ins2Log("UpdateDevice", ex.ToString)
            Return enResultUpdateDevice.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Update Device
    ''' </summary>
    ''' <param name="BTDevice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDevice(ByVal BTDevice As CyneVex.BTDevice) As enResultUpdateDevice
        ' Rewrites the whole device from the in-memory BTDevice: its RT_DEVICE columns, each
        ' existing RT_DEVICE_CONF item, and then all its key objects, which are deleted and
        ' reinserted rather than updated in place. Any failed step returns at once, leaving
        ' earlier steps executed unless the caller's transaction is rolled back.
        Try

            Ins2Log("UpdateDevice", "========= Start procedure =========")

            'Nella tabella RT_DEVICE_CONF  è possibile avere più records con lo stesso identificativo AID come se ci fossero due
            'dispositivi nel quadro con lo stesso AID: entranbi verrebbero cercati attraverso l'identificativo AID presente nella 
            'tabella RT_DEVICE_CONF, il risultato anomalo sarebbe difficilmente giustificabile e porta alla rottura del sistema.
            'Per questo motivo il primo record POSITION che viene trovato lo convertiamo nel record relativo al posizionamento
            'dispositivo all'interno di un quadro: BTDevice.AID 
            'BTDevice.AID = è una proprietà pre caricata che viene cambiata quando, un dispositivo configurato, viene
            'modificato mediante la pagina WEB di amministrazione. 
            Dim ConfItems = BTDevice.GetBTConfs()
            ' Picks the configuration items named AID. The query is evaluated lazily, so Count and
            ' the loop below each enumerate ConfItems.
            Dim ConfItemAID = From conf In ConfItems
                              Where conf.Name = "AID"
                              Select conf

            If ConfItemAID.Count > 0 Then
                'We have found at list one POSITION value
                'and we assume POSITION has only one value in the same time 
                For Each ConfItemAIDPosition In ConfItemAID
                    ' Only the first AID item is reconciled. Example: an empty BTDevice.AID with
                    ' item value A1 sets the device AID to A1, while BTDevice.AID B2 overwrites
                    ' the item value with B2. Either way, the RT_DEVICE and RT_DEVICE_CONF updates
                    ' below write the same AID.
                    If BTDevice.AID = "" Then
                        BTDevice.AID = ConfItemAIDPosition.ConfValue
                    Else
                        ConfItemAIDPosition.ConfValue = BTDevice.AID
                    End If
                    Exit For
                Next
            End If

            Dim CMD_InsertNewDevice As New SQLiteCommand
            If lcTransactionInAction = True Then CMD_InsertNewDevice.Transaction = lcSQLiteTransaction
            CMD_InsertNewDevice.Connection = lcSQLiteConnectionPrj

            Dim lcQuery As String
            Dim RecordCount2Check As Integer


            'add RT_DEVICE INTO DB

            lcQuery = "UPDATE RT_DEVICE" & _
                                " set " & _
                               " id_device=@id_device," & _
                               " aid=@aid," & _
                               " user_descr=@user_descr," & _
                               " id_bus=@id_bus," & _
                               " id_system=@id_system," & _
                               " id_room=@id_room," & _
                               " id_box=@id_box," & _
                               " modobj=@modobj," & _
                               " config_mode=@config_mode," & _
                               " nr_id=@nr_id," & _
                                " id_icon=@id_icon," & _
                               " id_apartment=@id_apartment," & _
                                " slots=@slots" & _
                                " WHERE ID_RT_DEVICE=" & BTDevice.ID_RT_Device


            ' Every listed column is overwritten from BTDevice, and nr_id and id_icon are reset to
            ' 0 on each update. The device id is appended to the text, while every other value is
            ' bound as a parameter.
            CMD_InsertNewDevice.CommandText = lcQuery
            Ins2Log("UpdateDevice", "SQL:" & lcQuery)

            CMD_InsertNewDevice.Parameters.AddWithValue("@id_device", BTDevice.ID_Device)
            CMD_InsertNewDevice.Parameters.AddWithValue("@aid", BTDevice.AID)
            CMD_InsertNewDevice.Parameters.AddWithValue("@user_descr", BTDevice.User_Desc)
            CMD_InsertNewDevice.Parameters.AddWithValue("@id_bus", BTDevice.ID_RT_Bus)
            CMD_InsertNewDevice.Parameters.AddWithValue("@id_system", BTDevice.ID_RT_System)

            CMD_InsertNewDevice.Parameters.AddWithValue("@id_room", BTDevice.ID_RT_Room)
            CMD_InsertNewDevice.Parameters.AddWithValue("@id_box", BTDevice.ID_RT_Box)
            CMD_InsertNewDevice.Parameters.AddWithValue("@modobj", BTDevice.ModObj)
            CMD_InsertNewDevice.Parameters.AddWithValue("@config_mode", BTDevice.ConfigMode)
            CMD_InsertNewDevice.Parameters.AddWithValue("@nr_id", 0)
            CMD_InsertNewDevice.Parameters.AddWithValue("@id_icon", 0)
            CMD_InsertNewDevice.Parameters.AddWithValue("@id_apartment", BTDevice.ID_RT_Apartment)
            CMD_InsertNewDevice.Parameters.AddWithValue("@slots", BTDevice.Slots)

            RecordCount2Check = CMD_InsertNewDevice.ExecuteNonQuery()
            ' Zero changed rows means the device id is unknown, which ends with enDbDataError
            ' before any configuration or key object is touched.
            If RecordCount2Check > 0 Then

                'add RT_DEVICE_CONF INTO DB
                lcQuery = "UPDATE RT_DEVICE_CONF" & _
                                        " SET item_value=@item_value" & _
                                       " WHERE ID_RT_DEVICE=" & BTDevice.ID_RT_Device & " AND ITEM_CONF=@ITEM_CONF"


                CMD_InsertNewDevice.CommandText = lcQuery
                Ins2Log("UpdateDevice", "SQL:" & lcQuery)

                ' Parameters are cleared on each pass so that neither the RT_DEVICE parameters nor
                ' the previous item's values linger. Each configuration item must already have a
                ' row for this device; otherwise the method returns enDbDataError partway through
                ' the list.
                For Each BTConf In BTDevice.GetBTConfs
                    CMD_InsertNewDevice.Parameters.Clear()
                    CMD_InsertNewDevice.Parameters.AddWithValue("@ITEM_CONF", BTConf.Name)
                    CMD_InsertNewDevice.Parameters.AddWithValue("@item_value", BTConf.ConfValue)
                    RecordCount2Check = CMD_InsertNewDevice.ExecuteNonQuery()
                    If RecordCount2Check <= 0 Then Return enResultUpdateDevice.enDbDataError
                Next

                'Retrieve RT_OBJECT to update
                Dim LocalDevice_RT_OBJECTS As New SafeObservableCollection(Of Integer)
                ' Collects the RT_OBJECT ids currently linked to the device. These are deleted and
                ' then passed back as forced ids, so the rebuilt key objects keep the old numbers
                ' where possible.
                Dim SQLCmd As New SQLiteDataAdapter
                lcQuery = "SELECT * FROM RT_AS_KO_DEVICE WHERE ID_RT_DEVICE=" & BTDevice.ID_RT_Device

                Ins2Log("UpdateDevice", "SQL:" & lcQuery)
                ' The select reuses the update command, keeping its transaction and the parameters
                ' of the last configuration item, which the SELECT text does not reference.
                If lcTransactionInAction = True Then CMD_InsertNewDevice.Transaction = lcSQLiteTransaction

                Dim DT As New DataTable
                DT.TableName = "GETID_RT_DEVICEBYID_RT_OBJECT"
                CMD_InsertNewDevice.CommandText = lcQuery
                SQLCmd.SelectCommand = CMD_InsertNewDevice
                SQLCmd.SelectCommand.Connection = lcSQLiteConnectionPrj
                ' Fill returns the number of rows added to DT. With zero rows the id list stays
                ' empty, so every key object then gets a freshly generated id.
                RecordCount2Check = SQLCmd.Fill(DT)
                If RecordCount2Check > 0 AndAlso DT.Rows.Count > 0 Then
                    For Each DRow As DataRow In DT.Rows
                        ' The column is converted with CInt, so a null ID_RT_OBJECT would throw
                        ' and end in enGenericError.
                        LocalDevice_RT_OBJECTS.Add(CInt(DRow("ID_RT_OBJECT")))
                    Next
                End If

                ' All linked key objects are deleted through DeleteKeyObject before any is
                ' reinserted. A single failure stops with enDbDataError, possibly after some have
                ' already been removed.
                If LocalDevice_RT_OBJECTS.Count > 0 Then
                    For Each ID_RT_OBJECT In LocalDevice_RT_OBJECTS
                        Dim IntDeleteKeyObject As enDeleteKeyObject
                        IntDeleteKeyObject = DeleteKeyObject(ID_RT_OBJECT)
                        If IntDeleteKeyObject <> enDeleteKeyObject.enNoError Then _
                                                Return enResultUpdateDevice.enDbDataError
                    Next
                End If

                For Each KO In BTDevice.GetKeyObjects
                    Dim ID_RT_OBJECT As Integer = 0
                    Dim ID_RT_OBJECT_Forced As Integer = 0

                    ' Takes the first non-zero id still in the list, removes it and reuses it; an
                    ' id of 0 is skipped because an Integer condition is False only for 0. Leaving
                    ' the loop right after Remove stops the enumeration of the changed collection.
                    ' Example: old ids 12 and 15 with three key objects give 12, 15 and then a new
                    ' index; with only one key object, 15 is not reused.
                    For Each LocalDeviceRT_OBJECT In LocalDevice_RT_OBJECTS
                        If LocalDeviceRT_OBJECT Then
                            ID_RT_OBJECT_Forced = LocalDeviceRT_OBJECT
                            LocalDevice_RT_OBJECTS.Remove(LocalDeviceRT_OBJECT)
                            Exit For
                        End If
                    Next

                    Dim IntInsertNewKeyObject As enResultInsertNewKeyObject
                    ' ID_RT_OBJECT is passed ByRef, so it comes back holding the forced or newly
                    ' generated id, which is then stored on the key object.
                    IntInsertNewKeyObject = InsertNewKeyObject(KO, BTDevice, ID_RT_OBJECT, ID_RT_OBJECT_Forced)
                    If IntInsertNewKeyObject <> enResultInsertNewKeyObject.enNoError Then _
                                            Return enResultUpdateDevice.enDbDataError
                    KO.ID_RT_Object = ID_RT_OBJECT

                    If KO.Is_Interface = True Then
                        ' Interface key objects also need a RT_AS_BUS_INTERFACE preload for the
                        ' device's bus. A result that compares equal to False, that is zero, ends
                        ' with enDbDataError.
                        RecordCount2Check = PreloadRT_AS_BUS_INTERFACE(KO.ID_RT_Object, KO.ID_Object, BTDevice.ID_RT_Bus)
                        If RecordCount2Check = False Then Return enResultUpdateDevice.enDbDataError
                    End If

                Next

                Ins2Log("UpdateDevice", "Procedure Ok")
                Return enResultUpdateDevice.enNoError

            Else
                Return enResultUpdateDevice.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("UpdateDevice", ex.ToString)
            Return enResultUpdateDevice.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Update one BTKeyObject
    ''' </summary>
    ''' <param name="ID_RT_OBJECT">from RT_OBJEC table</param>
    ''' <param name="Enabled">from RT_OBJEC table</param>
    ''' <param name="USER_DESCR">from RT_OBJEC table</param>
    ''' <param name="ID_ROOM">from RT_OBJEC table</param>
    ''' <param name="POSITION">from RT_OBJEC_CONF table with KEY_CONF='POSITION' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateKeyObject(ByVal ID_RT_OBJECT As Integer, ByVal Enabled As Boolean, ByVal USER_DESCR As String, _
                                    ByVal ID_ROOM As Integer, ByVal POSITION As String) As enResultUpdateKeyObject
        ' Updates one key object's Disable, USER_DESCR and ID_ROOM in RT_OBJECT, and then its
        ' POSITION value in RT_OBJECT_CONF. Each statement must change at least one row, or
        ' enDbDataError is returned. This command is not attached to lcSQLiteTransaction.
        Try

            Ins2Log("UpdateKeyObject", "========= Start procedure =========")

            Dim CMD_UpdateNewDevice As New SQLiteCommand
            Dim lcQuery As String
            Dim RecordCount2Check As Integer


            '1) update RT_OBJECT INTO DB
            lcQuery = "UPDATE RT_OBJECT" & _
                                    " SET Disable = @Disable,USER_DESCR=@USER_DESCR,ID_ROOM=@ID_ROOM" & _
                                    " WHERE ID_RT_OBJECT=" & ID_RT_OBJECT

            CMD_UpdateNewDevice.CommandText = lcQuery
            Ins2Log("UpdateKeyObject", "SQL:" & lcQuery)
            ' The table stores the inverse flag: Enabled = True writes Disable = False.
            CMD_UpdateNewDevice.Parameters.AddWithValue("@Disable", Not Enabled)
            CMD_UpdateNewDevice.Parameters.AddWithValue("@USER_DESCR", USER_DESCR)
            CMD_UpdateNewDevice.Parameters.AddWithValue("@ID_ROOM", ID_ROOM)
            CMD_UpdateNewDevice.Connection = lcSQLiteConnectionPrj
            RecordCount2Check = CMD_UpdateNewDevice.ExecuteNonQuery()

            If RecordCount2Check > 0 Then

                'update RT_OBJECT_CONF INTO DB
                lcQuery = "UPDATE RT_OBJECT_CONF SET KEY_VALUE=@KEY_VALUE" & _
                                       " WHERE ID_RT_OBJECT=" & ID_RT_OBJECT & " AND KEY_CONF='POSITION'"
                ' The earlier parameters stay in the collection and only @KEY_VALUE is added. A
                ' key object without a POSITION row gives enDbDataError, even though RT_OBJECT was
                ' already updated.
                CMD_UpdateNewDevice.CommandText = lcQuery
                Ins2Log("UpdateKeyObject", "SQL:" & lcQuery)
                CMD_UpdateNewDevice.Parameters.AddWithValue("@KEY_VALUE", POSITION)
                CMD_UpdateNewDevice.Connection = lcSQLiteConnectionPrj
                RecordCount2Check = CMD_UpdateNewDevice.ExecuteNonQuery()
                If RecordCount2Check > 0 Then
                    Ins2Log("UpdateKeyObject", "Procedure Ok")
                    Return enResultUpdateKeyObject.enNoError
                Else
                    Return enResultUpdateKeyObject.enDbDataError
                End If

            Else
                Return enResultUpdateKeyObject.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("UpdateKeyObject", ex.ToString)
            Return enResultUpdateKeyObject.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Delete device and all record relateed to ID_RT_Device
    ''' </summary>
    ''' <param name="ID_RT_DEVICE"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteDevice(ByVal ID_RT_DEVICE As Integer) As enDeleteDevice
        ' Deletes the RT_DEVICE row and then its RT_DEVICE_CONF and RT_AS_KO_DEVICE rows. Row
        ' counts are not checked, so an unknown id still returns enNoError. These statements do
        ' not delete the RT_OBJECT or RT_OBJECT_CONF rows of the device's key objects.
        Try

            Ins2Log("DeleteDevice", "========= Start procedure =========")

            Dim SQLCmd As New SQLiteCommand
            If lcTransactionInAction = True Then SQLCmd.Transaction = lcSQLiteTransaction
            Dim SQL As String = "DELETE FROM  RT_DEVICE WHERE ID_RT_DEVICE = " & ID_RT_DEVICE

            SQLCmd.CommandText = SQL
            Ins2Log("DeleteDevice", "SQL:" & SQL)
            SQLCmd.Connection = lcSQLiteConnectionPrj
            Dim RecordCount2Check As Integer = SQLCmd.ExecuteNonQuery()
            'try to remove from RT_DEVICE_CONF and RT_AS_KO_DEVICE anyway

            SQL = "DELETE FROM  RT_DEVICE_CONF WHERE ID_RT_DEVICE = " & ID_RT_DEVICE
            SQLCmd.CommandText = SQL
            Ins2Log("DeleteDevice", "SQL:" & SQL)
            SQLCmd.Connection = lcSQLiteConnectionPrj
            RecordCount2Check = SQLCmd.ExecuteNonQuery()

            SQL = "DELETE FROM  RT_AS_KO_DEVICE WHERE ID_RT_DEVICE = " & ID_RT_DEVICE
            SQLCmd.CommandText = SQL
            Ins2Log("DeleteDevice", "SQL:" & SQL)
            SQLCmd.Connection = lcSQLiteConnectionPrj
            RecordCount2Check = SQLCmd.ExecuteNonQuery()

            Return enDeleteDevice.enNoError

        Catch ex As Exception
            Ins2Log("DeleteDevice", ex.ToString)
            Return enDeleteDevice.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Insert one Key Object (provided from cache) into new configuration
    ''' </summary>
    ''' <param name="KeyObject"></param>
    ''' <param name="BtDevice"></param>
    ''' <param name="ID_RT_Object"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertNewKeyObject(ByVal KeyObject As CyneVex.KeyObject, _
                                       ByVal BtDevice As CyneVex.BTDevice, _
        ByRef ID_RT_Object As Integer, Optional ByVal ID_RT_OBJECT_Forced As Integer = 0) As enResultInsertNewKeyObject

        ' Inserts one key object in three steps: RT_OBJECT, then its RT_AS_KO_DEVICE link to
        ' BtDevice, then one RT_OBJECT_CONF row per configuration item. It returns enDbDataError
        ' as soon as an insert changes no rows. ID_RT_Object is an output: it receives the forced
        ' id when ID_RT_OBJECT_Forced is non-zero, otherwise the index that GetNewIndex produces
        ' for RT_OBJECT.
        Try

            Ins2Log("InsertNewKeyObject", "========= Start procedure =========")

            'Generate new ID_RT_OBJECT for the new Key Object
            If ID_RT_OBJECT_Forced = 0 Then
                ' A False from GetNewIndex ends with enNoData before anything is written.
                If GetNewIndex("RT_OBJECT", "ID_RT_Object", ID_RT_Object) = False Then Return enResultInsertNewKeyObject.enNoData
            Else
                ID_RT_Object = ID_RT_OBJECT_Forced
            End If
            ' The id is stored on the key object first because the link insert reads it back from
            ' KeyObject.ID_RT_Object.
            KeyObject.ID_RT_Object = ID_RT_Object

            'Generate new "Progressive" for [RT_DEVICE] table 
            'all KO have different Progressive value in RT_DEVICE table
            Dim Progressive As Integer
            ' The progressive value is drawn from the PROGRESSIVE column of RT_DEVICE, not
            ' RT_OBJECT, and is stored in RT_OBJECT.progressive.
            If GetNewIndex("RT_DEVICE", "PROGRESSIVE", Progressive) = False Then Return enResultInsertNewKeyObject.enNoData

            Dim SQLCmd As New SQLiteCommand
            If lcTransactionInAction = True Then SQLCmd.Transaction = lcSQLiteTransaction

            Dim SQL As String
            SQL = "INSERT INTO [RT_OBJECT] ([id_rt_object], [key_object], [user_descr], [id_collection], [progressive], [esistenza], [id_room], [slot], [slot_size], [config_mode], [id_conv_rule], [nr_id], [disable]) " & _
                        "VALUES (@id_rt_object, @key_object, @user_descr, @id_collection, @progressive, @esistenza, @id_room, @slot, @slot_size, @config_mode, @id_conv_rule, @nr_id, @disable)"
            SQLCmd.CommandText = SQL

            SQLCmd.Connection = lcSQLiteConnectionPrj
            Ins2Log("InsertNewKeyObject", "SQL:" & SQL)
            ' New rows always start with config_mode 0, esistenza 1 and nr_id 0, and disable holds
            ' the inverse of KeyObject.Enable.
            Dim config_mode As Integer = 0
            SQLCmd.Parameters.AddWithValue("@id_rt_object", ID_RT_Object)
            SQLCmd.Parameters.AddWithValue("@key_object", KeyObject.Name)
            SQLCmd.Parameters.AddWithValue("@user_descr", KeyObject.User_Descr)
            SQLCmd.Parameters.AddWithValue("@id_collection", KeyObject.ID_RT_Collection)
            SQLCmd.Parameters.AddWithValue("@progressive", Progressive)
            SQLCmd.Parameters.AddWithValue("@esistenza", 1)
            SQLCmd.Parameters.AddWithValue("@id_room", KeyObject.ID_RT_Room)
            SQLCmd.Parameters.AddWithValue("@slot", KeyObject.Slot)
            SQLCmd.Parameters.AddWithValue("@slot_size", KeyObject.SlotsSize)
            SQLCmd.Parameters.AddWithValue("@config_mode", config_mode)
            SQLCmd.Parameters.AddWithValue("@id_conv_rule", KeyObject.id_conv_rule)
            SQLCmd.Parameters.AddWithValue("@nr_id", 0)
            SQLCmd.Parameters.AddWithValue("@disable", Not KeyObject.Enable)

            Dim RecordCount2Check As Integer = SQLCmd.ExecuteNonQuery()
            If RecordCount2Check > 0 Then
                'Insert new RT_AS_KO_DEVICE record

                SQLCmd = New SQLiteCommand
                ' A fresh command is used for each table, so no parameter from the previous insert
                ' carries over; the transaction therefore has to be attached again.
                If lcTransactionInAction = True Then SQLCmd.Transaction = lcSQLiteTransaction

                SQL = "INSERT INTO [RT_AS_KO_DEVICE] ([id_rt_device], [id_rt_object], [id_apartment], [id_bus], [id_system], [id_collection]) " & _
                           "VALUES (@id_rt_device, @id_rt_object, @id_apartment, @id_bus, @id_system, @id_collection)"
                SQLCmd.CommandText = SQL
                SQLCmd.Connection = lcSQLiteConnectionPrj
                Ins2Log("InsertNewKeyObject", "SQL:" & SQL)
                Dim progr As Integer = 0

                SQLCmd.Parameters.Clear()
                SQLCmd.Parameters.AddWithValue("@id_rt_device", BtDevice.ID_RT_Device)
                SQLCmd.Parameters.AddWithValue("@id_rt_object", KeyObject.ID_RT_Object)
                SQLCmd.Parameters.AddWithValue("@id_apartment", BtDevice.ID_RT_Apartment)
                SQLCmd.Parameters.AddWithValue("@id_bus", BtDevice.ID_RT_Bus)
                ' id_system comes from the key object, while id_bus and id_apartment come from the
                ' device.
                SQLCmd.Parameters.AddWithValue("@id_system", KeyObject.ID_RT_System)
                SQLCmd.Parameters.AddWithValue("@id_collection", KeyObject.ID_RT_Collection)

                RecordCount2Check = SQLCmd.ExecuteNonQuery()
                If RecordCount2Check > 0 Then
                    'Insert new RT_OBJECT_CONF INTO DB

                    SQLCmd = New SQLiteCommand
                    If lcTransactionInAction = True Then SQLCmd.Transaction = lcSQLiteTransaction

                    SQL = "INSERT INTO RT_OBJECT_CONF (key_conf, key_value, id_rt_object, progressive, visible, item_conf, conf_type, [hidden]) VALUES (@key_conf, @key_value, @id_rt_object, @progressive, @visible, @item_conf, @conf_type, @hidden)"
                    SQLCmd.CommandText = SQL
                    SQLCmd.Connection = lcSQLiteConnectionPrj
                    Ins2Log("InsertNewKeyObject", "SQL:" & SQL)
                    ' progr numbers the configuration rows from 1 in list order, so three items
                    ' get 1, 2 and 3. The numbering restarts for each key object.
                    progr = 0
                    For Each konf In KeyObject.GetBTKConfs()
                        progr += 1
                        SQLCmd.Parameters.Clear()
                        SQLCmd.Parameters.AddWithValue("@key_conf", konf.Name)
                        SQLCmd.Parameters.AddWithValue("@key_value", konf.ConfValue)
                        SQLCmd.Parameters.AddWithValue("@id_rt_object", ID_RT_Object)
                        SQLCmd.Parameters.AddWithValue("@progressive", progr)
                        SQLCmd.Parameters.AddWithValue("@visible", CInt(konf.Visible))
                        SQLCmd.Parameters.AddWithValue("@item_conf", "XXXX")
                        SQLCmd.Parameters.AddWithValue("@conf_type", CInt(konf.ConfigType))
                        SQLCmd.Parameters.AddWithValue("@hidden", CInt(konf.Hidden))
                        RecordCount2Check = SQLCmd.ExecuteNonQuery()
                        ' A failed configuration insert returns enDbDataError while the RT_OBJECT
                        ' and link rows stay written.
                        If RecordCount2Check <= 0 Then Return enResultInsertNewKeyObject.enDbDataError
                    Next

                    Ins2Log("InsertNewKeyObject", "Procedure Ok")
                    Return enResultInsertNewKeyObject.enNoError
                Else
                    Return enResultInsertNewKeyObject.enDbDataError
                End If

            Else
                Return enResultInsertNewKeyObject.enDbDataError
            End If

        Catch ex As Exception
            Ins2Log("InsertNewKeyObject", ex.ToString)
            Return enResultInsertNewKeyObject.enGenericError
        End Try

    End Function

#End Region

#Region "Collection for KeyObject"
    ''' <summary>
    ''' Return Collection information for one Key Object from CATALOGUE
    ''' Note Even if the DS_out contains a table, this may be empy
    ''' </summary>
    ''' <param name="KeyObjectIn"></param>
    ''' <param name="ID_BUS"></param>
    ''' <param name="ID_SYSTEM"></param>
    ''' <param name="DS_out"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCollection4KeyObject(ByVal KeyObjectIn As Integer, ByVal ID_BUS As Integer, ByVal ID_SYSTEM As Integer, ByRef DS_out As DataSet) As Boolean
        ' Reads, from the catalogue database, the collections a key object can belong to for one
        ' bus and system, ordered by id_collection. The rows are added to DS_out as a table named
        ' COLLECTION only when at least one is found. No rows still returns True; False is
        ' returned only when an exception occurs.
        Try
            Ins2Log("GetCollection4KeyObject", "========= Start procedure =========")
            Dim SQLCmd As New SQLiteCommand
            Dim MySqlAdapter As New SQLiteDataAdapter
            Dim dt As New DataTable
            Dim recordcount As Integer
            Dim SQL As String

            dt.TableName = "COLLECTION"
            ' The INNER JOINs drop any collection that lacks a type, a bus-system row, or a group
            ' maximum for its system and group, so such collections are not returned.
            SQL = "SELECT AS_OBJECT_COLLECTION.id_collection, AS_OBJECT_COLLECTION.id_group, EN_COLLECTION.xml_key_conf, EN_COLLECTION.xml_key_value, EN_COLLECTION_TYPE.xml_key_collection, AS_GROUP_MAX_DEVICE.qta_max FROM AS_OBJECT_COLLECTION INNER JOIN EN_COLLECTION ON AS_OBJECT_COLLECTION.id_collection = EN_COLLECTION.id_collection INNER JOIN AS_BUS_SYSTEM ON EN_COLLECTION.id_system = AS_BUS_SYSTEM.id_system INNER JOIN EN_COLLECTION_TYPE ON EN_COLLECTION.id_collection_type = EN_COLLECTION_TYPE.id_collection_type INNER JOIN AS_GROUP_MAX_DEVICE ON AS_BUS_SYSTEM.id_system = AS_GROUP_MAX_DEVICE.id_system AND  AS_OBJECT_COLLECTION.id_group = AS_GROUP_MAX_DEVICE.id_goup WHERE (AS_OBJECT_COLLECTION.key_object = " & KeyObjectIn & ") AND  (AS_BUS_SYSTEM.id_bus = " & ID_BUS & ") AND  (AS_BUS_SYSTEM.id_system = " & ID_SYSTEM & ") ORDER BY AS_OBJECT_COLLECTION.id_collection"

            Ins2Log("GetCollection4KeyObject", "MODOBJ SQL:" & SQL)

            SQLCmd.CommandText = SQL
            MySqlAdapter.SelectCommand = SQLCmd
            ' This query runs on lcSQLiteConnectionCatalogue, not the project connection, and uses
            ' no transaction. Fill opens a closed connection for the call and closes it again.
            MySqlAdapter.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            recordcount = MySqlAdapter.Fill(dt)
            If recordcount > 0 Then
                Ins2Log("GetCollection4KeyObject", "Recordcount:" & recordcount)
                ' DS_out must be a DataSet supplied by the caller. If it is Nothing, or already
                ' holds a table named COLLECTION, this call throws and the function returns False.
                DS_out.Tables.Add(dt)
                Return True
            Else
                'key object with a collection not in the catalogue
                Return True
            End If
        Catch ex As Exception
            Ins2Log("GetCollection4KeyObject", ex.ToString)
            Return False
        End Try
    End Function
#End Region


End Class
