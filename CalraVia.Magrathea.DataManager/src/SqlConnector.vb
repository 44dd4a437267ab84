' Keeps two SQLite connections, one to a catalogue database and one to a project database, and
' copies lookup tables from them into DataTables returned through ByRef parameters. A caller opens
' a connection with OpenConnectionCatalogue or OpenConnectionProject, then calls LoadStaticData,
' which reads only the catalogue connection, or LoadProjectStaticData, which reads only the
' project connection. The Close functions close and release each connection. Each Open, Close and
' Load function logs through Ins2Log and reports failure by returning False instead of throwing,
' writing the exception text to the log.
Imports System.Data.SQLite
Imports CalraVia.Common




Partial Public Class SqlConnector
    ''' <summary>
    ''' Created on the first OpenConnectionCatalogue call and reused by later calls.
    ''' CloseConnectionCatalogue sets it back to Nothing, so the next open builds a new object.
    ''' </summary>
    Private lcSQLiteConnectionCatalogue As SQLite.SQLiteConnection = Nothing
    ''' <summary>
    ''' Managed the same way as the catalogue connection, but by OpenConnectionProject and
    ''' CloseConnectionProject.
    ''' </summary>
    Private lcSQLiteConnectionPrj As SQLite.SQLiteConnection = Nothing
    Private lcSQLiteTransaction As SQLite.SQLiteTransaction = Nothing
    Private lcTransactionInAction As Boolean = False
    Private lcLogger As CalraVia.Common.BtLogger = Nothing

    Private _Logging As Integer = 0
    ''' <summary>
    ''' Starts as the folder holding the running application's executable, read when the instance is
    ''' created.
    ''' </summary>
    Private _PathLogging As String = My.Application.Info.DirectoryPath

    Public Property Logging() As Integer
        Get
            Return (_Logging)
        End Get
        Set(ByVal Logging As Integer)
            _Logging = Logging
        End Set
    End Property


    Public Property PathLogging() As String
        Get
            Return (_PathLogging)
        End Get
        Set(ByVal PathLogging As String)
            _PathLogging = PathLogging
        End Set
    End Property

    ''' <summary>
    ''' Exposes lcTransactionInAction, which starts as False.
    ''' </summary>
    Public ReadOnly Property TransactionInAction() As Boolean
        Get
            Return (lcTransactionInAction)
        End Get
    End Property

    ''' <summary>
    ''' Set only after the project connection opens successfully. A failed open keeps the previous
    ''' path, and CloseConnectionProject does not clear it, so after a close it still reports the
    ''' last path that opened.
    ''' </summary>
    Dim _DBProjectPath As String
    Public ReadOnly Property DBProjectPath() As String
        Get
            Return (_DBProjectPath)
        End Get
    End Property


    ''' <summary>
    ''' Calls initLogging, writes a start line and a success line to the log, and always returns
    ''' True.
    ''' </summary>
    Public Function Init() As Boolean

        '***creazione directory log ed iniz variabili
        initLogging()

        Ins2Log("Init", "========= Start procedure =========")

        Ins2Log("Init", "Procedure OK")

        Return True


    End Function

    ''' <summary>
    ''' Closes any existing catalogue connection, points it at DBPath and opens it. Returns True on
    ''' success, or logs the exception and returns False.
    ''' </summary>
    Public Function OpenConnectionCatalogue(ByVal DBPath As String) As Boolean
        Ins2Log("OpenConnectionCatalogue", "========= Start procedure =========")

        ' The connection string cannot be changed while the connection is open, so an existing
        ' connection is closed first. Errors from that Close are ignored so that a broken
        ' connection does not block reopening.
        If (lcSQLiteConnectionCatalogue Is Nothing) Then
            lcSQLiteConnectionCatalogue = New SQLite.SQLiteConnection
        Else
            Try
                lcSQLiteConnectionCatalogue.Close()
            Catch e As Exception

            End Try
        End If

        ' The path is added unquoted, so a DBPath of C:\db\cat.db gives the connection string data
        ' source=C:\db\cat.db.
        lcSQLiteConnectionCatalogue.ConnectionString = "data source=" & DBPath


        Try
            lcSQLiteConnectionCatalogue.Open()

            Ins2Log("OpenConnectionCatalogue", "Procedure OK")

            Return True


        Catch ex As Exception
            Ins2Log("OpenConnectionCatalogue", ex.ToString)
            ' After a failed open the field still holds the closed connection object, so the next
            ' call closes it again and reuses it.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works like OpenConnectionCatalogue on the project connection. It also records DBPath for
    ''' DBProjectPath, but only once Open has succeeded.
    ''' </summary>
    Public Function OpenConnectionProject(ByVal DBPath As String) As Boolean
        Ins2Log("OpenConnectionProject", "========= Start procedure =========")

        If lcSQLiteConnectionPrj Is Nothing Then
            lcSQLiteConnectionPrj = New SQLite.SQLiteConnection
        Else
            Try
                lcSQLiteConnectionPrj.Close()
            Catch e As Exception

            End Try

        End If

        lcSQLiteConnectionPrj.ConnectionString = "data source=" & DBPath


        Try
            lcSQLiteConnectionPrj.Open()
            _DBProjectPath = DBPath
            Ins2Log("OpenConnectionProject", "Procedure OK")

            Return True

        Catch ex As Exception
            Ins2Log("OpenConnectionProject", ex.ToString)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns True even when no catalogue connection is open, so it can be called more than once.
    ''' The success line is logged only when a connection was actually closed.
    ''' </summary>
    Public Function CloseConnectionCatalogue() As Boolean
        Ins2Log("CloseConnectionCatalogue", "========= Start procedure =========")
        Try

            If Not lcSQLiteConnectionCatalogue Is Nothing Then
                lcSQLiteConnectionCatalogue.Close()
                ' Setting the field to Nothing makes OpenConnectionCatalogue create a new
                ' connection object next time, and makes LoadStaticData fail until the connection
                ' is reopened.
                lcSQLiteConnectionCatalogue = Nothing

                Ins2Log("CloseConnectionCatalogue", "Procedure OK")
            End If

            Return True


        Catch ex As Exception
            Ins2Log("CloseConnectionCatalogue", ex.ToString)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Works like CloseConnectionCatalogue on the project connection, and leaves DBProjectPath
    ''' unchanged.
    ''' </summary>
    Public Function CloseConnectionProject() As Boolean
        Ins2Log("CloseConnectionProject", "========= Start procedure =========")
        Try

            If Not lcSQLiteConnectionPrj Is Nothing Then
                lcSQLiteConnectionPrj.Close()
                lcSQLiteConnectionPrj = Nothing

                Ins2Log("CloseConnectionProject", "Procedure OK")
            End If

            Return True


        Catch ex As Exception
            Ins2Log("CloseConnectionProject", ex.ToString)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Fills thirteen tables one after another from the catalogue connection, each with its own
    ''' adapter and command, and returns True only if every query succeeds. Each ByRef argument is
    ''' replaced with a new DataTable, not cleared, so any other references the caller holds to the
    ''' old tables keep the old rows. If a query throws, the tables assigned before it already hold
    ''' new data, the later arguments keep whatever the caller passed in, and the function returns
    ''' False.
    ''' </summary>
    Public Function LoadStaticData(ByRef DT_EN_DEVICE As DataTable, ByRef DT_EN_KEY_OBJECT As DataTable, ByRef DT_EN_BUS As DataTable, ByRef DT_EN_SYSTEM As DataTable, ByRef DT_CONFIG_MODEbyID_DEVICE As DataTable, ByRef DT_AS_DEVICE_SYSTEM As DataTable, ByRef DT_AS_KEY_OBJECT_SYSTEM_BUS As DataTable, ByRef DT_EN_CONV_RULE As DataTable, ByRef DT_AS_HIDDEN_KCONF As DataTable, ByRef DT_AS_BUS_INTERFACE As DataTable, ByRef DT_EN_ICON As DataTable, ByRef DT_AS_ICON_KO As DataTable, ByRef DT_AS_BUS_SYSTEM As DataTable) As Boolean
        Dim lcSQL As String
        Dim lcNRow As Integer

        Dim lcAdapter As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter1 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand1 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter2 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand2 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter3 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand3 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter4 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand4 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter5 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand5 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter6 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand6 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter7 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand7 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter8 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand8 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter9 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand9 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand


        Dim lcAdapterr As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommandr As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapterr1 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommandr1 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapterIcon As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommandIcon As SQLite.SQLiteCommand = New SQLite.SQLiteCommand


        ' If the catalogue connection is Nothing, the first Fill throws and the function returns
        ' False after logging. If the connection exists but is closed, the adapter opens it for
        ' each Fill.
        Try
            Ins2Log("LoadStaticData", "========= Start procedure =========")

            '*****EN_DEVICE
            Ins2Log("LoadStaticData", "loading EN_DEVICE")
            ' The inner joins return a device only if it has matching brand, line, item and system
            ' rows. The line match uses both id_brand and id_line. Devices whose modobj is NULL
            ' are left out. The alias Descr_System is needed because EN_DEVICE.descr is also
            ' selected, and two columns named descr would collide in the DataTable.
            lcSQL = "SELECT        EN_DEVICE.id_device, EN_DEVICE.code, EN_DEVICE.name, EN_DEVICE.descr, EN_DEVICE.modobj, EN_DEVICE.id_brand, EN_DEVICE.id_line, EN_DEVICE.visible, " & _
       " EN_DEVICE.progressive, EN_DEVICE.id_family, EN_DEVICE.id_system, EN_DEVICE.id_item, EN_DEVICE.visibility_type, EN_DEVICE.dependent, " & _
       " EN_BRAND.brand_name, EN_LINE.line_name, EN_ITEM.slots, EN_SYSTEM.descr AS Descr_System, EN_DEVICE.IS_GATEWAY" & _
       " FROM            EN_DEVICE INNER JOIN" & _
       " EN_BRAND ON EN_DEVICE.id_brand = EN_BRAND.id_brand INNER JOIN" & _
       " EN_LINE ON EN_DEVICE.id_brand = EN_LINE.id_brand AND EN_DEVICE.id_line = EN_LINE.id_line INNER JOIN" & _
       " EN_ITEM ON EN_DEVICE.id_item = EN_ITEM.id_item INNER JOIN" & _
       " EN_SYSTEM ON EN_DEVICE.id_system = EN_SYSTEM.id_system" & _
       " WHERE        (NOT (EN_DEVICE.modobj IS NULL))" & _
       " ORDER BY EN_DEVICE.id_brand, EN_DEVICE.id_line "


            lcSQLiteCommand.CommandText = lcSQL
            lcAdapter.SelectCommand = lcSQLiteCommand


            DT_EN_DEVICE = New DataTable

            lcAdapter.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            ' Fill returns the number of rows added to the new table, and the next line logs that
            ' count.
            lcNRow = lcAdapter.Fill(DT_EN_DEVICE)

            Ins2Log("LoadStaticData", "EN_DEVICE recordcount:" & lcNRow)

            '*****EN_KEY_OBJECT
            Ins2Log("LoadStaticData", "loading EN_KEY_OBJECT")

            ' The condition visible <> 0 also drops rows where visible is NULL, because a
            ' comparison with NULL is never true.
            lcSQL = "SELECT EN_KEY_OBJECT.*, EN_OBJECT_DEVICE_FAMILY.family_name FROM EN_OBJECT_DEVICE_FAMILY INNER JOIN EN_KEY_OBJECT ON EN_OBJECT_DEVICE_FAMILY.id_family = EN_KEY_OBJECT.id_family WHERE(visible <> 0)"


            lcSQLiteCommand1.CommandText = lcSQL
            lcAdapter1.SelectCommand = lcSQLiteCommand1


            DT_EN_KEY_OBJECT = New DataTable

            lcAdapter1.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter1.Fill(DT_EN_KEY_OBJECT)

            Ins2Log("LoadStaticData", "EN_KEY_OBJECT recordcount:" & lcNRow)

            '******EN_BUS
            Ins2Log("LoadStaticData", "loading EN_BUS")

            ' Only buses that have a matching EN_BUS_TYPE row are returned, sorted by id_bus.
            lcSQL = "SELECT EN_BUS_TYPE.desc_bus_type, EN_BUS.id_bus, EN_BUS.descr, EN_BUS.id_bus_type, EN_BUS.level_descr, EN_BUS.level FROM EN_BUS INNER JOIN EN_BUS_TYPE ON EN_BUS.id_bus_type = EN_BUS_TYPE.id_bus_type ORDER BY ID_BUS"


            lcSQLiteCommand5.CommandText = lcSQL
            lcAdapter5.SelectCommand = lcSQLiteCommand5


            DT_EN_BUS = New DataTable

            lcAdapter5.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter5.Fill(DT_EN_BUS)

            Ins2Log("LoadStaticData", "EN_BUS recordcount:" & lcNRow)

            '******EN_SYSTEM
            Ins2Log("LoadStaticData", "loading EN_SYSTEM")

            lcSQL = "SELECT * FROM EN_SYSTEM ORDER BY id_system"


            lcSQLiteCommandr1.CommandText = lcSQL
            lcAdapterr1.SelectCommand = lcSQLiteCommandr1


            DT_EN_SYSTEM = New DataTable

            lcAdapterr1.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapterr1.Fill(DT_EN_SYSTEM)

            Ins2Log("LoadStaticData", "EN_SYSTEM recordcount:" & lcNRow)

            '*****CONFIG_MODEbyID_DEVice
            Ins2Log("LoadStaticData", "loading CONFIG_MODEbyID_DEVICE")

            ' Gives one row per device for each config mode of its item. A device whose item has
            ' three modes appears three times, and a device whose item has no modes does not
            ' appear. Rows are sorted only by config_mode, so the rows for one device are not
            ' grouped together.
            lcSQL = "SELECT EN_DEVICE.ID_DEVICE, AS_ITEM_CONFIG_MODE.config_mode FROM AS_ITEM_CONFIG_MODE INNER JOIN EN_DEVICE ON AS_ITEM_CONFIG_MODE.id_item = EN_DEVICE.id_item ORDER BY AS_ITEM_CONFIG_MODE.config_mode"


            lcSQLiteCommand4.CommandText = lcSQL
            lcAdapter4.SelectCommand = lcSQLiteCommand4


            DT_CONFIG_MODEbyID_DEVICE = New DataTable

            lcAdapter4.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter4.Fill(DT_CONFIG_MODEbyID_DEVICE)

            Ins2Log("LoadStaticData", "CONFIG_MODEbyID_DEVICE recordcount:" & lcNRow)

            '*****AS_DEVICE_SYSTEM
            Ins2Log("LoadStaticData", "loading  AS_DEVICE_SYSTEM")


            ' The device_modobj column is loaded here alongside the device and system ids, ordered
            ' by system.
            lcSQL = "SELECT id_device, id_system,device_modobj FROM AS_DEVICE_SYSTEM ORDER BY id_system"


            lcSQLiteCommand3.CommandText = lcSQL
            lcAdapter3.SelectCommand = lcSQLiteCommand3


            DT_AS_DEVICE_SYSTEM = New DataTable

            lcAdapter3.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter3.Fill(DT_AS_DEVICE_SYSTEM)

            Ins2Log("LoadStaticData", "AS_DEVICE_SYSTEM recordcount:" & lcNRow)

            Ins2Log("LoadStaticData", "loading  AS_KEY_OBJECT_SYSTEM_BUS")

            ' The join with EN_BUS adds no columns. It only drops links whose id_bus has no EN_BUS
            ' row. A key object whose system is served by two buses produces two rows.
            lcSQL = "SELECT AS_OBJECT_SYSTEM.key_object, AS_OBJECT_SYSTEM.id_system, AS_BUS_SYSTEM.id_bus FROM AS_OBJECT_SYSTEM INNER JOIN AS_BUS_SYSTEM ON AS_OBJECT_SYSTEM.id_system = AS_BUS_SYSTEM.id_system INNER JOIN EN_BUS ON AS_BUS_SYSTEM.id_bus = EN_BUS.id_bus ORDER BY AS_BUS_SYSTEM.id_bus, AS_OBJECT_SYSTEM.id_system"


            lcSQLiteCommand2.CommandText = lcSQL
            lcAdapter2.SelectCommand = lcSQLiteCommand2


            DT_AS_KEY_OBJECT_SYSTEM_BUS = New DataTable

            lcAdapter2.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter2.Fill(DT_AS_KEY_OBJECT_SYSTEM_BUS)

            Ins2Log("LoadStaticData", "AS_KEY_OBJECT_SYSTEM_BUS recordcount:" & lcNRow)

            '*****EN_CONV_RULE
            Ins2Log("LoadStaticData", "loading  EN_CONV_RULE")

            ' Conversion rules are loaded in id_conv_rule order, which the jump_id_conv_rule
            ' column refers back to by id.
            lcSQL = "SELECT id_conv_rule, item_conf, item_conf_value, object_conf, object_conf_value, always_true, jump_id_conv_rule FROM EN_CONV_RULE ORDER BY id_conv_rule"


            lcSQLiteCommand6.CommandText = lcSQL
            lcAdapter6.SelectCommand = lcSQLiteCommand6


            DT_EN_CONV_RULE = New DataTable

            lcAdapter6.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter6.Fill(DT_EN_CONV_RULE)

            Ins2Log("LoadStaticData", "EN_CONV_RULE recordcount:" & lcNRow)

            Ins2Log("LoadStaticData", "loading  AS_HIDDEN_KCONF")

            ' This query and the other SELECT * queries without ORDER BY return rows in whatever
            ' order SQLite produces, so callers should not rely on row position.
            lcSQL = "SELECT * FROM AS_HIDDEN_KCONF "


            lcSQLiteCommand7.CommandText = lcSQL
            lcAdapter7.SelectCommand = lcSQLiteCommand7


            DT_AS_HIDDEN_KCONF = New DataTable

            lcAdapter7.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter7.Fill(DT_AS_HIDDEN_KCONF)

            Ins2Log("LoadStaticData", "AS_HIDDEN_KCONF recordcount:" & lcNRow)

            ''''''''''''''' DT_AS_BUS_INTERFACE
            Ins2Log("LoadStaticData", "loading  AS_BUS_INTERFACE")

            lcSQL = "SELECT * FROM AS_BUS_INTERFACE "


            lcSQLiteCommand9.CommandText = lcSQL
            lcAdapter9.SelectCommand = lcSQLiteCommand9


            DT_AS_BUS_INTERFACE = New DataTable

            lcAdapter9.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapter9.Fill(DT_AS_BUS_INTERFACE)

            Ins2Log("LoadStaticData", "AS_BUS_INTERFACE recordcount:" & lcNRow)


            ''''''''''''''icone'''''''''''''''
            Ins2Log("LoadStaticData", "loading  EN_ICON")

            lcSQL = "SELECT * FROM EN_ICON "


            lcSQLiteCommandIcon.CommandText = lcSQL
            lcAdapterIcon.SelectCommand = lcSQLiteCommandIcon


            DT_EN_ICON = New DataTable

            lcAdapterIcon.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapterIcon.Fill(DT_EN_ICON)

            Ins2Log("LoadStaticData", "EN_ICON recordcount:" & lcNRow)

            Ins2Log("LoadStaticData", "loading  AS_ICON_KO")

            lcSQL = "SELECT * FROM AS_ICON_KO "


            lcSQLiteCommandr.CommandText = lcSQL
            lcAdapterr.SelectCommand = lcSQLiteCommandr


            DT_AS_ICON_KO = New DataTable

            lcAdapterr.SelectCommand.Connection = lcSQLiteConnectionCatalogue
            lcNRow = lcAdapterr.Fill(DT_AS_ICON_KO)

            Ins2Log("LoadStaticData", "AS_ICON_KO recordcount:" & lcNRow)

            Ins2Log("LoadStaticData", "loading  AS_BUS_SYSTEM")
            ' Loads the bus-to-system links directly, unlike the earlier join, which kept only
            ' links to buses that exist in EN_BUS.
            lcSQL = "SELECT AS_BUS_SYSTEM.id_bus,AS_BUS_SYSTEM.id_system  FROM AS_BUS_SYSTEM ORDER BY AS_BUS_SYSTEM.id_bus, AS_BUS_SYSTEM.id_system"


            lcSQLiteCommand8.CommandText = lcSQL
            lcAdapter8.SelectCommand = lcSQLiteCommand8


            DT_AS_BUS_SYSTEM = New DataTable

            lcAdapter8.SelectCommand.Connection = lcSQLiteConnectionCatalogue

            lcNRow = lcAdapter8.Fill(DT_AS_BUS_SYSTEM)

            Ins2Log("LoadStaticData", "AS_BUS_SYSTEM recordcount:" & lcNRow)


            Ins2Log("LoadStaticData", "Procedure OK")

            Return True


        Catch ex As Exception
            Ins2Log("LoadStaticData", ex.ToString)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Fills the room, floor and box type tables from the project connection, in the same style as
    ''' LoadStaticData. A failure partway through leaves the earlier arguments replaced with new
    ''' tables and returns False.
    ''' </summary>
    Public Function LoadProjectStaticData(ByRef DT_RT_ROOM_TYPE As DataTable, ByRef DT_RT_FLOOR_TYPE As DataTable, ByRef DT_RT_BOX_TYPE As DataTable) As Boolean
        Dim lcSQL As String
        Dim lcNRow As Integer


        Dim lcAdapter As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand As SQLite.SQLiteCommand = New SQLite.SQLiteCommand
        Dim lcAdapter1 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand2 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Dim lcAdapter2 As New SQLite.SQLiteDataAdapter
        Dim lcSQLiteCommand3 As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

        Try
            Ins2Log("LoadProjectStaticData", "========= Start procedure =========")

            '*****RT_ROOM_TYPE
            Ins2Log("LoadProjectStaticData", "loading RT_ROOM_TYPE")
            lcSQL = "SELECT * FROM RT_ROOM_TYPE ORDER BY ID_ROOM_TYPE"

            lcSQLiteCommand.CommandText = lcSQL
            lcAdapter.SelectCommand = lcSQLiteCommand


            DT_RT_ROOM_TYPE = New DataTable

            ' These tables come from the project database, so OpenConnectionProject must have
            ' succeeded first. Otherwise Fill throws and the function returns False.
            lcAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj
            lcNRow = lcAdapter.Fill(DT_RT_ROOM_TYPE)

            Ins2Log("LoadProjectStaticData", "EN_DEVICE recordcount:" & lcNRow)


            '*****RT_FLOOR_TYPE
            Ins2Log("LoadProjectStaticData", "loading RT_FLOOR_TYPE")
            lcSQL = "SELECT * FROM RT_FLOOR_TYPE ORDER BY ID_FLOOR"

            lcSQLiteCommand2.CommandText = lcSQL
            lcAdapter1.SelectCommand = lcSQLiteCommand2


            DT_RT_FLOOR_TYPE = New DataTable

            lcAdapter1.SelectCommand.Connection = lcSQLiteConnectionPrj
            lcNRow = lcAdapter1.Fill(DT_RT_FLOOR_TYPE)

            Ins2Log("LoadProjectStaticData", "EN_DEVICE recordcount:" & lcNRow)

            '*****RT_BOX_TYPE
            Ins2Log("LoadProjectStaticData", "loading RT_BOX_TYPE")
            lcSQL = "SELECT * FROM RT_BOX_TYPE ORDER BY ID_BOX_TYPE"

            lcSQLiteCommand3.CommandText = lcSQL
            lcAdapter2.SelectCommand = lcSQLiteCommand3


            DT_RT_BOX_TYPE = New DataTable

            lcAdapter2.SelectCommand.Connection = lcSQLiteConnectionPrj
            lcNRow = lcAdapter2.Fill(DT_RT_BOX_TYPE)

            Ins2Log("LoadProjectStaticData", "EN_DEVICE recordcount:" & lcNRow)
            Ins2Log("LoadProjectStaticData", "Procedure OK")

            Return True


        Catch ex As Exception
            Ins2Log("LoadProjectStaticData", ex.ToString)
            Return False
        End Try


    End Function

End Class
