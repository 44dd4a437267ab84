Imports System.Data.SQLite

' The device insert and the addresses that key objects take in the collections of a system (ConnectorInterface.InsertDevice/.PresetConfig).
Partial Public Class SqlConnector

    ''' <summary>
    ''' Inserts a device (RT_DEVICE) and its configurators (RT_DEVICE_CONF). The new ID_RT_DEVICE is
    ''' MAX+1, or the one given when ForcedID_RT_DEVICE; BTDevice.ID_RT_Device gets it.
    ''' </summary>
    Public Function InsertNewDevice(ByVal BTDevice As CyneVex.BTDevice, ByVal ForcedID_RT_DEVICE As Boolean, ByRef ID_RT_DEVICE As Integer) As enResultInsertNewDevice
        Try
            Ins2Log("InsertNewDevice", "========= Start procedure =========")
            ' When ForcedID_RT_DEVICE is True, the ID_RT_DEVICE value passed in is used unchanged.
            ' Otherwise GetNewIndex fills it through ByRef, and if that call fails the method
            ' returns enNoData before BTDevice or the database is touched.
            If Not ForcedID_RT_DEVICE AndAlso Not GetNewIndex("RT_DEVICE", "ID_RT_DEVICE", ID_RT_DEVICE) Then Return enResultInsertNewDevice.enNoData
            ' The id is written back before any insert, so the caller's BTDevice carries it even
            ' when a later step fails.
            BTDevice.ID_RT_Device = ID_RT_DEVICE
            ' As in UpdateDevice, the first AID configurator holds the device's AID.
            For Each Conf In BTDevice.GetBTConfs.Where(Function(c) c.Name = "AID").Take(1)
                ' Only the first configurator named AID is involved. An empty device AID is filled
                ' from it, and a non-empty one overwrites it, so both rows agree. For example, AID
                ' "" with configurator value "X" gives AID "X". With no AID configurator,
                ' BTDevice.AID is stored as it stands.
                If BTDevice.AID = "" Then BTDevice.AID = Conf.ConfValue Else Conf.ConfValue = BTDevice.AID
            Next
            ' NR_ID and ID_ICON are written as the literal 0 and are not taken from BTDevice.
            Dim Command As New SQLiteCommand("INSERT INTO RT_DEVICE (ID_RT_DEVICE, ID_DEVICE, AID, USER_DESCR, ID_APARTMENT, ID_BUS, ID_SYSTEM, ID_ROOM, ID_BOX, MODOBJ, CONFIG_MODE, NR_ID, ID_ICON, SLOTS) " &
                                             "VALUES (@id_rt_device, @id_device, @aid, @user_descr, @id_apartment, @id_bus, @id_system, @id_room, @id_box, @modobj, @config_mode, 0, 0, @slots)", lcSQLiteConnectionPrj)
            ' The command joins the shared transaction only while lcTransactionInAction is set, so
            ' its rows commit or roll back with the caller's batch. Otherwise each statement runs
            ' on its own.
            If lcTransactionInAction Then Command.Transaction = lcSQLiteTransaction
            Command.Parameters.AddWithValue("@id_rt_device", ID_RT_DEVICE)
            Command.Parameters.AddWithValue("@id_device", BTDevice.ID_Device)
            Command.Parameters.AddWithValue("@aid", BTDevice.AID)
            Command.Parameters.AddWithValue("@user_descr", BTDevice.User_Desc)
            Command.Parameters.AddWithValue("@id_apartment", BTDevice.ID_RT_Apartment)
            Command.Parameters.AddWithValue("@id_bus", BTDevice.ID_RT_Bus)
            Command.Parameters.AddWithValue("@id_system", BTDevice.ID_RT_System)
            Command.Parameters.AddWithValue("@id_room", BTDevice.ID_RT_Room)
            Command.Parameters.AddWithValue("@id_box", BTDevice.ID_RT_Box)
            Command.Parameters.AddWithValue("@modobj", BTDevice.ModObj)
            ' ConfigMode is stored as its integer value.
            Command.Parameters.AddWithValue("@config_mode", CInt(BTDevice.ConfigMode))
            Command.Parameters.AddWithValue("@slots", BTDevice.Slots)
            ' Zero affected rows counts as enDbDataError, and no configurator rows are written.
            If Command.ExecuteNonQuery() <= 0 Then Return enResultInsertNewDevice.enDbDataError
            ' The same command object is reused, so its connection and transaction stay set, and
            ' only the text and parameters change.
            Command.CommandText = "INSERT INTO RT_DEVICE_CONF (ID_RT_DEVICE, ITEM_CONF, ITEM_VALUE, PROGRESSIVE) VALUES (@id_rt_device, @item_conf, @item_value, @progressive)"
            Dim Progressive As Integer = 0
            For Each Conf In BTDevice.GetBTConfs
                ' PROGRESSIVE numbers the configurators 1, 2, 3 and so on in GetBTConfs order.
                Progressive += 1
                ' Clearing is needed because AddWithValue appends, and the previous row's
                ' parameters would otherwise still be on the command.
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("@id_rt_device", ID_RT_DEVICE)
                Command.Parameters.AddWithValue("@item_conf", Conf.Name)
                Command.Parameters.AddWithValue("@item_value", Conf.ConfValue)
                Command.Parameters.AddWithValue("@progressive", Progressive)
                ' If one configurator insert affects no rows, the device row and earlier
                ' configurator rows already written stay in place within this method.
                If Command.ExecuteNonQuery() <= 0 Then Return enResultInsertNewDevice.enDbDataError
            Next
            Ins2Log("InsertNewDevice", "Procedure Ok")
            Return enResultInsertNewDevice.enNoError
        Catch ex As Exception
            Ins2Log("InsertNewDevice", ex.ToString)
            Return enResultInsertNewDevice.enGenericError
        End Try
    End Function

    ''' <summary>Takes the address (PROGRESSIVE) of a collection of a system for a key object.</summary>
    Public Function InsertRT_Object_In_Struct(ByVal ID_APARTMENT As Integer, ByVal ID_BUS As Integer, ByVal ID_SYSTEM As Integer, ByVal ID_COLLECTION As Integer,
                                              ByVal ID_RT_OBJECT As Integer, ByVal PROGRESSIVE As Integer) As Boolean
        Try
            Ins2Log("InsertRT_Object_In_Struct", "========= Start procedure =========")
            ' Nothing here checks whether PROGRESSIVE is already held in that collection.
            ' GetListAddressForCollection gives the free ones.
            Dim Command As New SQLiteCommand("INSERT INTO RT_OBJECT_IN_STRUCT (ID_APARTMENT, ID_BUS, ID_SYSTEM, ID_COLLECTION, ID_RT_OBJECT, PROGRESSIVE) " &
                                             "VALUES (@id_apartment, @id_bus, @id_system, @id_collection, @id_rt_object, @progressive)", lcSQLiteConnectionPrj)
            If lcTransactionInAction Then Command.Transaction = lcSQLiteTransaction
            Command.Parameters.AddWithValue("@id_apartment", ID_APARTMENT)
            Command.Parameters.AddWithValue("@id_bus", ID_BUS)
            Command.Parameters.AddWithValue("@id_system", ID_SYSTEM)
            Command.Parameters.AddWithValue("@id_collection", ID_COLLECTION)
            Command.Parameters.AddWithValue("@id_rt_object", ID_RT_OBJECT)
            Command.Parameters.AddWithValue("@progressive", PROGRESSIVE)
            ' True only when one or more rows were inserted. Any exception, such as a constraint
            ' failure, is logged and gives False.
            Return Command.ExecuteNonQuery() > 0
        Catch ex As Exception
            Ins2Log("InsertRT_Object_In_Struct", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>ThereIsKo tells whether a key object holds an address of the collection.</summary>
    Public Function TherIsKoInCollection(ByVal ID_APARTMENT As Integer, ByVal ID_BUS As Integer, ByVal ID_SYSTEM As Integer, ByVal ID_COLLECTION As Integer,
                                         ByRef ThereIsKo As Boolean) As enTherisKoInCollection
        Try
            Ins2Log("TherIsKoInCollection", "========= Start procedure =========")
            ' The count covers every row of the collection, whatever its object or address.
            Dim Command As New SQLiteCommand("SELECT COUNT(*) FROM RT_OBJECT_IN_STRUCT WHERE ID_APARTMENT = @id_apartment AND ID_BUS = @id_bus AND ID_SYSTEM = @id_system AND ID_COLLECTION = @id_collection", lcSQLiteConnectionPrj)
            If lcTransactionInAction Then Command.Transaction = lcSQLiteTransaction
            Command.Parameters.AddWithValue("@id_apartment", ID_APARTMENT)
            Command.Parameters.AddWithValue("@id_bus", ID_BUS)
            Command.Parameters.AddWithValue("@id_system", ID_SYSTEM)
            Command.Parameters.AddWithValue("@id_collection", ID_COLLECTION)
            ' SQLite returns COUNT as a 64-bit integer, hence CLng. On an exception ThereIsKo
            ' keeps the value the caller passed.
            ThereIsKo = CLng(Command.ExecuteScalar()) > 0
            Return enTherisKoInCollection.enNoError
        Catch ex As Exception
            Ins2Log("TherIsKoInCollection", ex.ToString)
            Return enTherisKoInCollection.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' The free addresses of a collection, ascending, as table LIST_ADDRESS (PROGRESSIVE): 1 to MaxAddress
    ''' (1 to 255 when MaxAddress is not above 0, no limit of its own), less those that key objects hold.
    ''' enItemNoFound when none is free.
    ''' </summary>
    Public Function GetListAddressForCollection(ByVal ID_APARTMENT As Integer, ByVal ID_BUS As Integer, ByVal ID_SYSTEM As Integer, ByVal ID_COLLECTION As Integer,
                                                ByVal MaxAddress As Integer, ByRef DS_out As DataSet) As enGetListAddressForCollection
        Try
            Ins2Log("GetListAddressForCollection", "========= Start procedure =========")
            ' Zero or negative limits become 255. For example, MaxAddress 0 yields candidates 1 to
            ' 255.
            If MaxAddress <= 0 Then MaxAddress = 255
            Dim Command As New SQLiteCommand("SELECT PROGRESSIVE FROM RT_OBJECT_IN_STRUCT WHERE ID_APARTMENT = @id_apartment AND ID_BUS = @id_bus AND ID_SYSTEM = @id_system AND ID_COLLECTION = @id_collection", lcSQLiteConnectionPrj)
            If lcTransactionInAction Then Command.Transaction = lcSQLiteTransaction
            ' Parameters are bound by name, so the order they are added in does not matter.
            Command.Parameters.AddWithValue("@id_collection", ID_COLLECTION)
            Command.Parameters.AddWithValue("@id_apartment", ID_APARTMENT)
            Command.Parameters.AddWithValue("@id_bus", ID_BUS)
            Command.Parameters.AddWithValue("@id_system", ID_SYSTEM)
            Dim Taken As New DataTable
            ' The adapter runs the command with its connection and any transaction already
            ' attached.
            Call New SQLiteDataAdapter(Command).Fill(Taken)
            Dim Addresses As New DataTable("LIST_ADDRESS")
            Addresses.Columns.Add("PROGRESSIVE", GetType(Integer))
            For Address As Integer = 1 To MaxAddress
                ' Each candidate is checked against every taken row, so the cost is MaxAddress
                ' times the taken count. NULL addresses are ignored, and taken values outside 1 to
                ' MaxAddress remove nothing. For example, taken {1, 3} with MaxAddress 4 leaves 2
                ' and 4.
                If Not Taken.AsEnumerable.Any(Function(r) Not IsDBNull(r(0)) AndAlso CInt(r(0)) = Address) Then Addresses.Rows.Add(Address)
            Next
            ' DS_out is left as the caller passed it when nothing is free.
            If Addresses.Rows.Count = 0 Then Return enGetListAddressForCollection.enItemNoFound
            ' A new DataSet is created only on success, holding just the LIST_ADDRESS table.
            DS_out = New DataSet
            DS_out.Tables.Add(Addresses)
            Return enGetListAddressForCollection.enNoError
        Catch ex As Exception
            Ins2Log("GetListAddressForCollection", ex.ToString)
            Return enGetListAddressForCollection.enGenericError
        End Try
    End Function

End Class
