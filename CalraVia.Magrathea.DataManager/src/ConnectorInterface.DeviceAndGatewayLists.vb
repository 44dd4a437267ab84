' Answers list queries about devices, buses and key objects from in-memory caches held by the
' class, and follows the bus-interface table read through the SQL connector to find which buses
' are linked. Each public method returns its busy code while lcBusy is set, and otherwise hands
' off to a private ACT counterpart that skips that check, so other code in the class can call the
' ACT versions directly. The device lists come from ACTListDeviceAction with one filter argument
' filled in. The gateway queries start from one device's bus, widen it with GetBusConnected's
' recursive walk, and then collect the cached devices or buses on every bus reached.
Imports System.Data.SqlClient
Imports CalraVia.Magrathea
Imports SqlConnector
Imports CyneVex
Imports CalraVia.Core
Imports CalraVia.Core.Asynch
Imports CalraVia.CloneObject

Partial Public Class ConnectorInterface

    ' NOTA le varie classi per la connessione al DB


    ' flag per sapere se la lib è stata inizializzata

    ' gestire per le Action un solo comando alla volta


    ' cache


    Private Function ACTListDevice(ByVal Code As String, _
                                   ByVal id_RT_Bus As Integer?, _
                                   ByVal id_RT_System As Integer?, _
                                   ByVal id_RT_Collection As Integer?, _
                                   ByVal ID_RT_KeyObject As Integer?, _
                                   ByVal ID_Family As Integer?, _
                                   ByVal Brand As String, _
                                   ByVal Line As String, _
                                   ByVal Configuration_Mode As ConfigModeEnum, _
                                   ByVal ID_RT_Box As Integer?, _
                                   ByVal ID_RT_Room As Integer?, _
                                   ByVal Is_Gateway As Boolean?, _
                                   ByVal Is_Interface As Boolean?, _
                                   ByRef BTDevice As List(Of BTDevice)) As enListDevice

        ' Passes every filter through unchanged, with 0 as the fourteenth argument and Nothing as
        ' the fifteenth, the two positions the key-object callers fill instead.
        Return ACTListDeviceAction(Code, id_RT_Bus, id_RT_System, id_RT_Collection, ID_RT_KeyObject, ID_Family, Brand, Line, Configuration_Mode, ID_RT_Box, ID_RT_Room, Is_Gateway, Is_Interface, 0, Nothing, BTDevice)
    End Function

    ''' <summary>
    ''' The key object goes in the fourteenth position, not the fifth ID_RT_KeyObject filter that
    ''' ACTReadKeyObjectDetail uses. Nothing passed for the enum parameter Configuration_Mode
    ''' arrives as its zero member, and Nothing for the nullable integers and booleans arrives as no
    ''' value.
    ''' </summary>
    Public Function ListDeviceBykeyO(ByVal KeyObject As Integer, ByRef BTDevice As List(Of BTDevice)) As enListDevice

        If lcBusy Then
            Return enListDevice.enBusy
        End If

        Return ACTListDeviceAction(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, KeyObject, Nothing, BTDevice)
    End Function

    Private Function ACTListDeviceBykeyO(ByVal KeyObject As Integer, ByRef BTDevice As List(Of BTDevice)) As enListDevice

        Return ACTListDeviceAction("", Nothing, Nothing, Nothing, Nothing, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, KeyObject, Nothing, BTDevice)
    End Function

    ''' <summary>
    ''' Busy guard first; the room id fills only the eleventh (ID_RT_Room) position of the shared
    ''' device query, and all other filters are empty.
    ''' </summary>
    Public Function ListDeviceByRoom(ByVal ID_RT_Room As Integer, ByRef BTDevice As List(Of BTDevice)) As enListDevice

        If lcBusy Then
            Return enListDevice.enBusy
        End If

        Return ACTListDeviceByRoom(ID_RT_Room, BTDevice)
    End Function

    Private Function ACTListDeviceByRoom(ByVal ID_RT_Room As Integer, ByRef BTDevice As List(Of BTDevice)) As enListDevice

        Return ACTListDeviceAction("", Nothing, Nothing, Nothing, Nothing, Nothing, "", "", Nothing, Nothing, ID_RT_Room, Nothing, Nothing, Nothing, Nothing, BTDevice)
    End Function

    ''' <summary>
    ''' Same pattern as ListDeviceByRoom, but the id fills the tenth (ID_RT_Box) position.
    ''' </summary>
    Public Function ListDeviceByBox(ByVal ID_RT_Box As Integer, ByRef BTDevice As List(Of BTDevice)) As enListDevice

        If lcBusy Then
            Return enListDevice.enBusy
        End If

        Return ACTListDeviceByBox(ID_RT_Box, BTDevice)
    End Function

    Private Function ACTListDeviceByBox(ByVal ID_RT_Box As Integer, ByRef BTDevice As List(Of BTDevice)) As enListDevice

        Return ACTListDeviceAction("", Nothing, Nothing, Nothing, Nothing, Nothing, "", "", Nothing, ID_RT_Box, Nothing, Nothing, Nothing, Nothing, Nothing, BTDevice)
    End Function

    Public Function ReadKeyObjectDetail(ByVal ID_RT_KeyObject As Integer, ByRef KeyObject As KeyObject) As enReadKeyObjectDetail

        If lcBusy Then
            Return enReadKeyObjectDetail.enBusy
        End If

        Return ACTReadKeyObjectDetail(ID_RT_KeyObject, KeyObject)
    End Function

    ''' <summary>
    ''' Runs the device query filtered on ID_RT_KeyObject and reads the key object back from
    ''' lcKeyObject, which is still Nothing after the call unless the callee filled it.
    ''' </summary>
    Private Function ACTReadKeyObjectDetail(ByVal ID_RT_KeyObject As Integer, ByRef KeyObject As KeyObject) As enReadKeyObjectDetail

        Ins2Log("ReadKeyObject", "========= Start procedure =========")

        Try
            Dim lstDevice As New List(Of BTDevice)
            Dim lcKeyObject As KeyObject = Nothing

            ' ID_RT_KeyObject fills the fifth filter position and lcKeyObject the fifteenth; every
            ' other filter is left empty.
            Dim action As enListDevice = ACTListDeviceAction("", Nothing, Nothing, Nothing, ID_RT_KeyObject, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, lcKeyObject, lstDevice)

            ' A successful query that produced no key object is reported as enNodata, not as
            ' success.
            If action = enListDevice.enNoError Then
                If lcKeyObject IsNot Nothing Then
                    ' The caller gets the object returned by CloneObject, not the instance
                    ' referenced by lcKeyObject.
                    KeyObject = CType(CloneObject(lcKeyObject), KeyObject)
                    Return enReadKeyObjectDetail.enNoError
                End If
                Return enReadKeyObjectDetail.enNodata
            End If

            ' Any other device-query code is converted by its underlying number, so it reaches the
            ' caller as the enReadKeyObjectDetail member with the same value.
            Return CType(action, enReadKeyObjectDetail)

        Catch ex As Exception
            Ins2Log("ReadKeyObject", ex.ToString)
            Return enReadKeyObjectDetail.enGenericError
        End Try

    End Function

    Public Function ListGatewayByDevice(ByVal ID_RT_Device As Integer, ByRef BTGatewayDevice As List(Of BTDevice)) As enListGatewayByDevice

        Try
            Return enListGatewayByDevice.enGenericError

        Catch ex As Exception
            Ins2Log("ListGatewayByDevice", ex.ToString)
            Return enListGatewayByDevice.enGenericError
        End Try

    End Function


#If False Then ' a repeat: the build takes the enum of ConnectorInterface.Enums.vb
    Public Enum enListDeviceByGateway
        enNoError = 0 ' elenco di dispositivo trovati 
        enNoData = 1 ' nessun dispositivo trovato
        enGenericError = -1  'errore generico
        enLibNotInit = -2  'La lib non è stata inizializzata correttamente
        enProjectNotinitialise = -3  ' project non inizializzato
        enBusy = -4
    End Enum
#End If


    ''' <summary>
    ''' Elenco dei Dispositivi collegati ad un Gateway
    ''' </summary>
    ''' <param name="ID_RT_Device">ID_RT_DEVICE del device da interrogare</param>
    ''' <param name="BTGatewayDevice">Elenco dei Dispositivi</param>
    Public Function ListDeviceByGateway(ByVal ID_RT_Device As Integer, ByRef BTGatewayDevice As List(Of BTDevice)) As enListDeviceByGateway

        ' The busy check stays in this public entry point; ACTListDeviceByGateway itself checks
        ' only lcLibInit and the device cache.
        If lcBusy Then
            Return enListDeviceByGateway.enBusy
        End If

        Return ACTListDeviceByGateway(ID_RT_Device, BTGatewayDevice)
    End Function

    Private Function ACTListDeviceByGateway(ByVal ID_RT_Device As Integer, ByRef BTGatewayDevice As List(Of BTDevice)) As enListDeviceByGateway

        Try

            Ins2Log("ListDeviceByGateway", "========= Start procedure =========")

            ' test se la lib è stata inizializzata
            If Not lcLibInit Then
                Ins2Log("ACTListDevice", "Lib not Init")
                Return enListDeviceByGateway.enLibNotInit
            End If

            ' A device cache that is Nothing is treated as a project that has not been loaded.
            If lcCacheBtDevice Is Nothing Then
                Ins2Log("ACTListDevice", "Project not Init")
                Return enListDeviceByGateway.enProjectNotinitialise
            End If

            ' The query is deferred, so Count and the loop below each enumerate the cache again.
            Dim lcBTDevice = From i As BTDevice In lcCacheBtDevice Where i.ID_RT_Device = ID_RT_Device Select i
            If lcBTDevice.Count = 0 Then
                Return enListDeviceByGateway.enNoData
            End If

            'cerco il bus che mi interessa
            Dim ID_RT_BUS As Integer

            ' If several cached entries share the device id, the bus of the last one wins; for
            ' example, entries on buses 5 then 7 leave ID_RT_BUS at 7.
            For Each itm As BTDevice In lcBTDevice
                ID_RT_BUS = itm.ID_RT_Bus
            Next

            ' The starting bus is added before the walk, so devices on the gateway's own bus, the
            ' gateway included, are part of the result, and GetBusConnected will not revisit it.
            Dim myBus As New ArrayList
            myBus.Add(ID_RT_BUS)

            ' recupero tutte le connessioni tra bus
            Dim dBusConnected As DataSet = Nothing
            ' The full bus-interface table is fetched on every call; GetBusConnected then filters
            ' it in memory.
            Select Case lcSqlConnector.GetRT_AS_BUS_INTERFACE(dBusConnected)

                Case SqlConnector.enGetRT_AS_BUS_INTERFACE.enNOError

                    If dBusConnected.Tables.Count > 0 Then
                        Dim DtAS_BUS_INTERFACE As DataTable

                        DtAS_BUS_INTERFACE = Nothing
                        DtAS_BUS_INTERFACE = dBusConnected.Tables("RT_AS_BUS_INTERFACE")

                        If Not DtAS_BUS_INTERFACE Is Nothing Then
                            GetBusConnected(ID_RT_BUS, myBus, DtAS_BUS_INTERFACE)
                        End If
                    End If

                ' On either error code the walk is skipped and myBus holds just the starting bus,
                ' so the result is the devices on that bus alone rather than an error.
                Case SqlConnector.enGetRT_AS_BUS_INTERFACE.enGenericError ' errore generale

                Case SqlConnector.enGetRT_AS_BUS_INTERFACE.enLibNotinitialize

            End Select


            ' Sorts the bus ids so the devices come out grouped by ascending bus; with myBus {1,
            ' 2, 4, 3} the order is 1, 2, 3, 4.
            Dim query = From row In myBus Order By row Select ID_BUS_OUT = row

            ' myBus always holds at least the starting bus, so this branch always runs and the
            ' caller's list is replaced with a new one before the count below.
            If query.Count > 0 Then
                BTGatewayDevice = New List(Of BTDevice)
                'tolgo i doppi e poi carico i dispositivi collegati
                For Each iBus In query.Distinct
                    Dim InID_BUS_OUT As Integer = CInt(iBus)

                    ' Devices are matched on ID_RT_Bus; a bus reached by the walk with no cached
                    ' devices adds nothing.
                    Dim lcNewBTDevice = From d As BTDevice In lcCacheBtDevice Where d.ID_RT_Bus = InID_BUS_OUT Select d
                    If lcNewBTDevice.Count > 0 Then
                        For Each itm In lcNewBTDevice
                            BTGatewayDevice.Add(itm)
                        Next
                    End If

                Next
            End If

            ' Returns enNoData when no cached device sits on any reached bus.
            If BTGatewayDevice.Count > 0 Then
                Return enListDeviceByGateway.enNoError
            Else
                Return enListDeviceByGateway.enNoData
            End If

        Catch ex As Exception
            Ins2Log("ListDeviceByGateway", ex.ToString)
            Return enListDeviceByGateway.enGenericError
        End Try

    End Function


#If False Then ' a repeat: the build takes the enum of ConnectorInterface.Enums.vb
    Public Enum enListBusByGateway
        enNoError = 0 ' elenco di trovati 
        enNoData = 1 ' nessuno trovato
        enGenericError = -1  'errore generico
        enLibNotInit = -2  'La lib non è stata inizializzata correttamente
        enProjectNotinitialise = -3  ' project non inizializzato
        enBusy = -4
    End Enum
#End If


    ''' <summary>
    ''' Elenco dei Bus collegati ad un Dispositivo
    ''' </summary>
    ''' <param name="id_RT_Device">ID_RT_DEVICE del device da interrogare</param>
    ''' <param name="BTGatewayBus">Elenco dei Bus</param>
    Public Function ListBusByGateway(ByVal ID_RT_Device As Integer, ByRef BTGatewayBus As List(Of BTBus)) As enListBusByGateway

        If lcBusy Then
            Return enListBusByGateway.enBusy
        End If

        Return ACTListBusByGateway(ID_RT_Device, BTGatewayBus)
    End Function

    ''' <summary>
    ''' Same walk as ACTListDeviceByGateway, but it collects BTBus entries from
    ''' lcCacheBTInstallation instead of devices; its guards check lcLibInit and the device cache.
    ''' </summary>
    Private Function ACTListBusByGateway(ByVal ID_RT_Device As Integer, ByRef BTGatewayBus As List(Of BTBus)) As enListBusByGateway

        Try

            Ins2Log("ListBusByGateway", "========= Start procedure =========")

            ' test se la lib è stata inizializzata
            If Not lcLibInit Then
                Ins2Log("ACTListDevice", "Lib not Init")
                Return enListBusByGateway.enLibNotInit

            End If

            If lcCacheBtDevice Is Nothing Then
                Ins2Log("ACTListDevice", "Project not Init")
                Return enListBusByGateway.enProjectNotinitialise
            End If

            ' As in ACTListDeviceByGateway, a device id absent from the cache gives enNoData, and
            ' the last matching entry decides the starting bus.
            Dim lcBTDevice = From i As BTDevice In lcCacheBtDevice Where i.ID_RT_Device = ID_RT_Device
            If lcBTDevice.Count = 0 Then
                Return enListBusByGateway.enNoData
            End If

            'cerco il bus che mi interessa
            Dim ID_RT_BUS As Integer

            For Each itm As BTDevice In lcBTDevice
                ID_RT_BUS = itm.ID_RT_Bus
            Next

            Dim myBus As New ArrayList
            myBus.Add(ID_RT_BUS)

            ' recupero tutte le connessioni tra bus
            Dim dBusConnected As DataSet = Nothing
            ' Error codes from the connector leave myBus with only the starting bus, so the result
            ' is that single bus if the installation cache holds it.
            Select Case lcSqlConnector.GetRT_AS_BUS_INTERFACE(dBusConnected)

                Case SqlConnector.enGetRT_AS_BUS_INTERFACE.enNOError

                    If dBusConnected.Tables.Count > 0 Then
                        Dim DtAS_BUS_INTERFACE As DataTable

                        DtAS_BUS_INTERFACE = Nothing
                        DtAS_BUS_INTERFACE = dBusConnected.Tables("RT_AS_BUS_INTERFACE")

                        If Not DtAS_BUS_INTERFACE Is Nothing Then
                            GetBusConnected(ID_RT_BUS, myBus, DtAS_BUS_INTERFACE)
                        End If
                    End If

                Case SqlConnector.enGetRT_AS_BUS_INTERFACE.enGenericError ' errore generale

                Case SqlConnector.enGetRT_AS_BUS_INTERFACE.enLibNotinitialize


            End Select


            ' myBus is never empty here, so BTGatewayBus is replaced with a new list before the
            ' final count.
            Dim query = From row In myBus Order By row Select ID_BUS_OUT = row

            If query.Count > 0 Then
                BTGatewayBus = New List(Of BTBus)
                'tolgo i doppi e poi carico i dati su BusDevice
                For Each iBus In query.Distinct
                    Dim InID_BUS_OUT As Integer = CInt(iBus)

                    ' myBus holds plant bus ids, so buses are matched on ID_RT_Bus, as in ListBusByBus.
                    Dim lcNewBTBus = From d In lcCacheBTInstallation.GetBTBuss Where d.ID_RT_Bus = InID_BUS_OUT
                    If lcNewBTBus.Count > 0 Then
                        For Each itm In lcNewBTBus
                            BTGatewayBus.Add(itm)
                        Next
                    End If

                Next
            End If

            ' enNoData means none of the reached bus ids matched a bus in the installation cache.
            If BTGatewayBus.Count > 0 Then
                Return enListBusByGateway.enNoError

            Else
                Return enListBusByGateway.enNoData
            End If

        Catch ex As Exception
            Ins2Log("ListBusByGateway", ex.ToString)
            Return enListBusByGateway.enGenericError
        End Try

    End Function


#If False Then ' a repeat: the build takes the enum of ConnectorInterface.Enums.vb
    Public Enum enListBusByBus
        enNoError = 0
        enNodata = 1
        enGenericError = -1  'errore generico
        enLibNotInit = -2  'La lib non è stata inizializzata correttamente
        enProjectNotinitialise = -3  ' project non inizializzato
        enBusy = -4
        enBusNottrovati = 2
    End Enum
#End If

    ''' <summary>
    ''' Per ricavare i Bus collegati 
    ''' </summary>
    Public Function ListBusByBus(ByVal KeyObject As List(Of Integer), _
                                              ByVal ID_RT_BUS As Integer, _
                                              ByRef ListBTBus As List(Of BTBus)) As enListBusByBus

        ' se sta orcando cache non posso fare altro
        If lcBusy Then
            Return enListBusByBus.enBusy

        End If

        Return ACTListBusByBus(KeyObject, ID_RT_BUS, ListBTBus)
    End Function

    ''' <summary>
    ''' Unlike the gateway queries, this seeds myBus with every project bus instead of walking from
    ''' one bus. It leaves the bus selection to ACTMapLogicbusByKeyoInterfaceAction, which receives
    ''' the key-object list, the interface table, the requested bus and the project bus ids.
    ''' </summary>
    Private Function ACTListBusByBus(ByVal KeyObject As List(Of Integer), _
                                              ByVal ID_RT_BUS As Integer, _
                                              ByRef ListBTBus As List(Of BTBus)) As enListBusByBus


        Ins2Log("ListBusByBus", "========= Start procedure =========")

        Try

            ' test se la lib è stata inizializzata
            If Not lcLibInit Then
                Ins2Log("ListBusByBus", "Lib not Init")
                Return enListBusByBus.enLibNotInit

            End If
            ' Only the installation cache is needed here; the device cache is not used.
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ListBusByBus", "Project not Init")
                Return enListBusByBus.enProjectNotinitialise
            End If


            Dim i As Integer
            ' The Guid is built from the cached project id; an exception from it is caught below
            ' and returns enGenericError.
            Dim guidProjectID As New Guid(lcCacheBTInstallation.ID_Project)
            Dim lstProjectBus As List(Of BTBus) = Nothing

            ' recupero l'elenco dei Bus presenti
            Dim action As enListBus = ACTListBus(guidProjectID, lstProjectBus, False)

            ' Any ACTListBus code other than enNoError is reported as enNodata, not passed
            ' through.
            Select Case action

                Case enListBus.enNoError

                    Dim myBus As New ArrayList

                    ' A project with no buses, a missing table or a failed table read all end as
                    ' enNodata and leave ListBTBus untouched.
                    If lstProjectBus.Count > 0 Then
                        For Each Itmbus As BTBus In lstProjectBus
                            myBus.Add(Itmbus.ID_RT_Bus)
                        Next
                        Dim dBusConnected As DataSet = Nothing
                        ' recupero tutte le connessioni tra bus
                        Select Case lcSqlConnector.GetRT_AS_BUS_INTERFACE(dBusConnected)

                            Case SqlConnector.enGetRT_AS_BUS_INTERFACE.enNOError

                                If dBusConnected.Tables.Count > 0 Then
                                    Dim DtAS_BUS_INTERFACE As DataTable

                                    DtAS_BUS_INTERFACE = Nothing
                                    DtAS_BUS_INTERFACE = dBusConnected.Tables("RT_AS_BUS_INTERFACE")

                                    If Not DtAS_BUS_INTERFACE Is Nothing Then
                                        Dim arrayBusLogic As New List(Of BTBusLogic)
                                        ' The requested bus must be one of the project buses;
                                        ' otherwise the mapping is skipped and enNodata returned.
                                        i = myBus.IndexOf(ID_RT_BUS)
                                        If i >= 0 Then
                                            ' arrayBusLogic starts empty and is read only when the
                                            ' mapping returns enNoError; any other code is
                                            ' returned as is, without touching ListBTBus.
                                            Dim ACTcoll As enListBusByBus = ACTMapLogicbusByKeyoInterfaceAction(KeyObject, DtAS_BUS_INTERFACE, ID_RT_BUS, myBus, arrayBusLogic, 0)
                                            If ACTcoll = enListBusByBus.enNoError Then
                                                ' Each logical bus is turned back into the cached
                                                ' BTBus with the same ID_RT_Bus, in the order the
                                                ' mapping produced; ids missing from the cache are
                                                ' dropped, so success can still yield an empty list.
                                                ListBTBus = New List(Of BTBus)
                                                For Each itmBus As BTBusLogic In arrayBusLogic
                                                    Dim InID_RT_BUS As Integer = itmBus.Id_RT_Bus
                                                    Dim lcBTBus = From d In lcCacheBTInstallation.GetBTBuss Where d.ID_RT_Bus = InID_RT_BUS
                                                    If lcBTBus.Count > 0 Then
                                                        For Each itm In lcBTBus
                                                            ListBTBus.Add(itm)
                                                        Next
                                                    End If
                                                Next

                                                ' Both branches return ACTcoll, so the caller sees
                                                ' the mapping's own code.
                                                Return ACTcoll

                                            End If
                                            Return ACTcoll

                                        End If
                                        Return enListBusByBus.enNodata
                                    Else
                                        Return enListBusByBus.enNodata
                                    End If
                                Else
                                    Return enListBusByBus.enNodata
                                End If

                            Case Else
                                Return enListBusByBus.enNodata

                        End Select
                    Else
                        Return enListBusByBus.enNodata
                    End If


                Case Else
                    Return enListBusByBus.enNodata

            End Select


        Catch ex As Exception
            Ins2Log("ListBusByBus", ex.ToString)
            Return enListBusByBus.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Depth-first walk over the interface table: for each row whose ID_BUS_IN equals the given
    ''' bus, appends ID_BUS_OUT to myBus and then walks from it. For example, rows 1→2, 2→4 and 1→3
    ''' starting from myBus {1} give {1, 2, 4, 3}. A bus already in myBus is neither added nor walked
    ''' again, so a cycle such as 1→2 and 2→1 ends. Any exception ends the walk silently and keeps
    ''' the buses added so far.
    ''' </summary>
    Private Sub GetBusConnected(ByVal ID_RT_BUS As Integer, ByRef myBus As ArrayList, ByVal Datatable As DataTable)

        Try
            Dim id As Integer
            ' Field(Of Integer) throws on a DBNull ID_BUS_IN, which ends the walk through the
            ' catch described above.
            Dim result = From row In Datatable Where row.Field(Of Integer)("ID_BUS_IN") = ID_RT_BUS Select row

            'aggiungo a MyBus
            If result.Count > 0 Then
                For Each itm In result
                    ' recupero quello in Uscita

                    id = CInt(itm.Item("ID_BUS_OUT"))

                    If myBus.Contains(id) Then Continue For
                    myBus.Add(id)

                    'chiamata ricorsiva
                    GetBusConnected(id, myBus, Datatable)

                Next
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only the busy guard lives here; the deletion and its result codes come from ACTDeleteDevice.
    ''' </summary>
    Public Function DeleteDevice(ByVal ID_RT_Device As Integer) As enDeleteDevice

        If lcBusy Then
            Return enDeleteDevice.enBusy
        End If

        Return ACTDeleteDevice(ID_RT_Device)
    End Function


End Class
