' Serves catalogue lookups for buses, systems and icon subtypes. It reads the class's in-memory
' tables (lcDT_EN_BUS, lcDT_EN_SYSTEM, lcDT_AS_BUS_INTERFACE, lcDT_AS_BUS_SYSTEM) or passes a
' filter dictionary to ACTGetBusses and ACTGetSystem. Each public function returns its busy code
' while lcBusy is set; otherwise it hands off to a private ACT counterpart. That counterpart logs
' a start line, refuses with a not-initialised code while lcLibInit is false, and fills the
' caller's ByRef list. Outcomes come back as per-operation enums, and an exception inside the ACT
' functions here is logged and turned into that operation's generic-error code.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports CalraVia.Core
Imports CalraVia.Common
Imports System.Data
Imports CalraVia.Logger
Imports CalraVia.Magrathea.SqlConnector
Imports Microsoft.VisualBasic
#End Region

Partial Public Class ConnectorInterface

#Region "Private var"

#End Region

    ''' <summary>
    ''' Public entry for the icon-subtype lookup; while lcBusy is set it returns enBusy at once,
    ''' writes no log entry and leaves BTIconKO as the caller passed it.
    ''' </summary>
    Public Function ListIconSubTypeForKeyObjectSubTypeForKeyObject(ByVal KeyObject As Integer, ByRef BTIconKO As List(Of CyneVex.BTIconKO)) As enListIconSubTypeForKeyObject
        If lcBusy Then
            Return enListIconSubTypeForKeyObject.enBusy
        End If
        Return ACTListIconSubTypeForKeyObjectSubTypeForKeyObject(KeyObject, BTIconKO)
    End Function
    ''' <summary>
    ''' Leaves the query to GetCatalogueListIconSubTypeForKeyObject and only grades its outcome:
    ''' success needs both a True return and at least one item in BTIconKO.
    ''' </summary>
    Private Function ACTListIconSubTypeForKeyObjectSubTypeForKeyObject(ByVal KeyObject As Integer, ByRef BTIconKO As List(Of CyneVex.BTIconKO)) As enListIconSubTypeForKeyObject
        Ins2Log("ListIconSubTypeForKeyObject", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ListIconSubTypeForKeyObjectDetail", "Lib not Init")
                Return enListIconSubTypeForKeyObject.enLibNotInit
            End If

            ' A False return and a True return with an empty list both map to enNodata, so callers
            ' cannot tell them apart. Count is read only after a True return; if the list were
            ' still Nothing there, the exception would be caught and reported as enGenericError.
            If GetCatalogueListIconSubTypeForKeyObject(KeyObject, BTIconKO) Then
                If BTIconKO.Count > 0 Then
                    Ins2Log("ListIconSubTypeForKeyObject", "Procedure Ok")
                    Return enListIconSubTypeForKeyObject.enNoError
                Else
                    Ins2Log("ListIconSubTypeForKeyObject", "No data")
                    Return enListIconSubTypeForKeyObject.enNodata
                End If
            Else
                Ins2Log("ListIconSubTypeForKeyObject", "No data")
                Return enListIconSubTypeForKeyObject.enNodata
            End If

        Catch ex As Exception
            Ins2Log("ListIconSubTypeForKeyObjectDetail", ex.ToString)
            Return enListIconSubTypeForKeyObject.enGenericError
        End Try
    End Function

#Region "API"

#Region "Catalogo"

#Region "001.0 - TipoBus"
    ''' <summary>
    ''' Unfiltered bus catalogue; a busy caller gets enBusy and an untouched list.
    ''' </summary>
    Public Function ListBusCatalogue(ByRef Buses As List(Of CyneVex.CatalogueBTBus)) As enRetriveListBusCatalogue
        If lcBusy Then
            Return enRetriveListBusCatalogue.enBusy
        End If
        Return ACTListBusCatalogue(Buses)
    End Function

    ''' <summary>
    ''' Copies each row of lcDT_EN_BUS into a new CatalogueBTBus, mapping desc_bus_type to Desc,
    ''' descr to Name, id_bus_type to Type, and Level and Id_Bus to the fields of the same name.
    ''' DBNull columns are skipped, so those properties keep whatever a new object starts with.
    ''' </summary>
    Private Function ACTListBusCatalogue(ByRef Buses As List(Of CyneVex.CatalogueBTBus)) As enRetriveListBusCatalogue
        Ins2Log("ListBusCatalogue", "========= Start procedure =========")
        Dim _bus As CyneVex.CatalogueBTBus
        Try
            If Not (lcLibInit) Then
                Ins2Log("ListBusCatalogue", "Lib not Init")
                Return enRetriveListBusCatalogue.enLibNotInit
            End If
            ' The output list is replaced only when the table has rows. With zero rows, Buses is
            ' left as passed in (possibly Nothing) and enNodata is returned. For example, a table
            ' of 3 rows yields a fresh list of 3 buses in table order.
            If lcDT_EN_BUS.Rows.Count > 0 Then
                Buses = New List(Of CyneVex.CatalogueBTBus)
                For Each _Riga As DataRow In lcDT_EN_BUS.Rows
                    _bus = New CyneVex.CatalogueBTBus()
                    If Not IsDBNull(_Riga("desc_bus_type")) Then _bus.Desc = _Riga("desc_bus_type")
                    If Not IsDBNull(_Riga("Level")) Then _bus.Level = _Riga("Level")
                    If Not IsDBNull(_Riga("descr")) Then _bus.Name = _Riga("descr")
                    If Not IsDBNull(_Riga("id_bus_type")) Then _bus.Type = _Riga("id_bus_type")
                    If Not IsDBNull(_Riga("Id_Bus")) Then _bus.Id_Bus = _Riga("Id_Bus")
                    Buses.Add(_bus)
                Next
                Ins2Log("ListBusCatalogue", "Procedure Ok")
                Return enRetriveListBusCatalogue.enNoError
            Else
                Ins2Log("ListBusCatalogue", "No data")
                Return enRetriveListBusCatalogue.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ListBusCatalogue", ex.ToString)
            Return enRetriveListBusCatalogue.enGenericError
        End Try
    End Function

#End Region

#Region "002.0 - TipoImp"
    ''' <summary>
    ''' Busy guard for the key-object bus lookup; the filtering itself happens in the ACT
    ''' counterpart.
    ''' </summary>
    Public Function ListBussesByKeyo(ByVal Key_object As Integer, ByRef Buses As List(Of CyneVex.CatalogueBTBus)) As enRetriveListBussesByKeyo
        If lcBusy Then
            Return enRetriveListBussesByKeyo.enBusy
        End If
        Return ACTListBussesByKeyo(Key_object, Buses)
    End Function
    ''' <summary>
    ''' Builds a one-entry filter keyed KEY_OBJECT and lets ACTGetBusses fill Buses through the
    ''' ByRef parameter. Only its Boolean outcome chooses between enNoError and enNodata.
    ''' </summary>
    Private Function ACTListBussesByKeyo(ByVal Key_object As Integer, ByRef Buses As List(Of CyneVex.CatalogueBTBus)) As enRetriveListBussesByKeyo
        Ins2Log("ListBussesByKeyo", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ListBusCatalogue", "Lib not Init")
                Return enRetriveListBussesByKeyo.enLibNotInit
            End If
            Dim _filter As New Dictionary(Of String, String)
            ' The Integer is converted to its decimal text to fit the Dictionary(Of String,
            ' String), so 42 is stored as "42".
            _filter.Add("KEY_OBJECT", Key_object)
            Ins2Log("ListBussesByKeyo", "Find busses with Key_object:" & Key_object)
            If ACTGetBusses(_filter, Buses) Then
                Ins2Log("ListBussesByKeyo", "Procedure Ok")
                Return enRetriveListBussesByKeyo.enNoError
            Else
                Ins2Log("ListBussesByKeyo", "No data")
                Return enRetriveListBussesByKeyo.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ListBussesByKeyo", ex.ToString)
            Return enRetriveListBussesByKeyo.enGenericError
        End Try
    End Function
#End Region

#Region "004.0 - IndRete"
    ''' <summary>
    ''' Busy guard for the device bus lookup.
    ''' </summary>
    Public Function ListBussesByDevice(ByVal Id_device As Integer, ByRef Buses As List(Of CyneVex.CatalogueBTBus)) As enRetriveListBussesByDevice
        If lcBusy Then
            Return enRetriveListBussesByDevice.enBusy
        End If
        Return ACTListBussesByDevice(Id_device, Buses)
    End Function
    ''' <summary>
    ''' Same flow as ACTListBussesByKeyo, but the single filter entry is keyed Id_device and carries
    ''' the device id as text.
    ''' </summary>
    Private Function ACTListBussesByDevice(ByVal Id_device As Integer, ByRef Buses As List(Of CyneVex.CatalogueBTBus)) As enRetriveListBussesByDevice
        Ins2Log("ListBussesByDevice", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ListBussesByDevice", "Lib not Init")
                Return enRetriveListBussesByDevice.enLibNotInit
            End If
            Dim _filter As New Dictionary(Of String, String)
            _filter.Add("Id_device", Id_device)
            Ins2Log("ListBussesByDevice", "Find busses with id_device:" & Id_device)
            If ACTGetBusses(_filter, Buses) Then
                Ins2Log("ListBussesByDevice", "Procedure Ok")
                Return enRetriveListBussesByDevice.enNoError
            Else
                Ins2Log("ListBussesByDevice", "No data")
                Return enRetriveListBussesByDevice.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ListBussesByDevice", ex.ToString)
            Return enRetriveListBussesByDevice.enGenericError
        End Try
    End Function
#End Region

#Region "005.0 - Sist"

    ''' <summary>
    ''' Busy guard for the key-object system lookup.
    ''' </summary>
    Public Function ListSystemsByKeyo(ByVal Key_object As Integer, ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enRetriveListSystemsByKeyo
        If lcBusy Then
            Return enRetriveListSystemsByKeyo.enBusy
        End If
        Return ACTListSystemsByKeyo(Key_object, Systems)
    End Function
    ''' <summary>
    ''' Filters systems by key object through ACTGetSystem, which receives Systems by reference. Its
    ''' Boolean result alone decides between enNoError and enNodata.
    ''' </summary>
    Private Function ACTListSystemsByKeyo(ByVal Key_object As Integer, ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enRetriveListSystemsByKeyo
        Ins2Log("ListSystemsByKeyo", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ListSystemsByKeyo", "Lib not Init")
                Return enRetriveListSystemsByKeyo.enLibNotInit
            End If
            Dim _filter As New Dictionary(Of String, String)
            Dim _Dataset As DataSet = Nothing
            Dim _Sys As CyneVex.CatalogueBTSystem
            Dim _dv As CyneVex.CatalogueBTDevice = Nothing
            _filter.Add("Key_object", Key_object)
            Ins2Log("ListSystemsByKeyo", "Find systems with key_object:" & Key_object)
            If ACTGetSystem(_filter, Systems) Then
                Ins2Log("ListSystemsByKeyo", "Procedure Ok")
                Return enRetriveListSystemsByKeyo.enNoError
            Else
                Ins2Log("ListSystemsByKeyo", "No data")
                Return enRetriveListSystemsByKeyo.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ListSystemsByKeyo", ex.ToString)
            Return enRetriveListSystemsByKeyo.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Busy guard for the device system lookup.
    ''' </summary>
    Public Function ListSystemsByDevice(ByVal Id_Device As Integer, ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enRetriveListSystemsByDevice
        If lcBusy Then
            Return enRetriveListSystemsByDevice.enBusy
        End If

        Return ACTListSystemsByDevice(Id_Device, Systems)
    End Function
    ''' <summary>
    ''' Same flow as ACTListSystemsByKeyo, with the filter entry keyed Id_Device instead of
    ''' Key_object.
    ''' </summary>
    Private Function ACTListSystemsByDevice(ByVal Id_Device As Integer, ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enRetriveListSystemsByDevice
        Ins2Log("ListSystemsByDevice", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ListSystemsByDevice", "Lib not Init")
                Return enRetriveListSystemsByDevice.enLibNotInit
            End If

            Dim _filter As New Dictionary(Of String, String)
            Dim _Dataset As DataSet = Nothing
            Dim _Sys As CyneVex.CatalogueBTSystem
            Dim _dv As CyneVex.CatalogueBTDevice = Nothing

            _filter.Add("Id_Device", Id_Device)
            Ins2Log("ListSystemsByDevice", "Find systems with id_device:" & Id_Device)
            If ACTGetSystem(_filter, Systems) Then
                Ins2Log("ListSystemsByDevice", "Procedure Ok")
                Return enRetriveListSystemsByDevice.enNoError
            Else
                Ins2Log("ListSystemsByDevice", "No data")
                Return enRetriveListSystemsByDevice.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ListSystemsByDevice", ex.ToString)
            Return enRetriveListSystemsByDevice.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Busy guard for the unfiltered system list.
    ''' </summary>
    Public Function ListSystems(ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enRetriveListSystems
        If lcBusy Then
            Return enRetriveListSystems.enBusy
        End If

        Return ACTListSystems(Systems)
    End Function
    ''' <summary>
    ''' Reads lcDT_EN_SYSTEM directly, not through ACTGetSystem, and returns the systems sorted
    ''' ascending by ID_SYSTEM.
    ''' </summary>
    Private Function ACTListSystems(ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enRetriveListSystems
        Ins2Log("ListSystems", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ListSystems", "Lib not Init")
                Return enRetriveListSystems.enLibNotInit
            End If

            Dim _filter As New Dictionary(Of String, String)
            Dim _Dataset As DataSet = Nothing
            Dim _Sys As CyneVex.CatalogueBTSystem

            ' Systems is replaced before the query, so on enNodata the caller receives an empty
            ' list rather than its old one.
            Systems = New List(Of CyneVex.CatalogueBTSystem)
            ' Field(Of Integer) throws when ID_SYSTEM is DBNull, so one such row sends the whole
            ' call to enGenericError instead of being skipped. The query is deferred: Count and
            ' the loop each run it, so the sort happens twice.
            Dim _Res = From registro In lcDT_EN_SYSTEM.AsEnumerable() Order By registro.Field(Of Integer)("ID_SYSTEM") Select registro
            If _Res.Count > 0 Then
                For Each _Riga As DataRow In _Res
                    _Sys = New CyneVex.CatalogueBTSystem
                    ' Column mapping: ID_SYSTEM to ID_System, Name to Name, DESCR to Desc,
                    ' XML_KEY_SYSTEM to Type and SYS_MODOBJ to ModObj, with DBNull columns leaving
                    ' the property unset. ACTListAllowedSystem4Bus repeats this mapping, so a
                    ' column change must be made in both.
                    If Not IsDBNull(_Riga("ID_SYSTEM")) Then _Sys.ID_System = _Riga("ID_SYSTEM")
                    If Not IsDBNull(_Riga("Name")) Then _Sys.Name = _Riga("Name")
                    If Not IsDBNull(_Riga("DESCR")) Then _Sys.Desc = _Riga("DESCR")
                    If Not IsDBNull(_Riga("XML_KEY_SYSTEM")) Then _Sys.Type = _Riga("XML_KEY_SYSTEM")
                    If Not IsDBNull(_Riga("SYS_MODOBJ")) Then _Sys.ModObj = _Riga("SYS_MODOBJ")
                    Systems.Add(_Sys)
                Next
                Ins2Log("ListSystems", "Procedure Ok")
                Return enRetriveListSystems.enNoError
            Else
                Ins2Log("ListSystems", "No data")
                Return enRetriveListSystems.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ListSystems", ex.ToString)
            Return enRetriveListSystems.enGenericError
        End Try
    End Function

#End Region

#End Region

#Region "AS TAbelle di associazione"

#Region "Busses"
    ''' <summary>
    ''' Busy guard for the output-bus lookup; the work is in the ACT counterpart below.
    ''' </summary>
    Public Function ListAllowBusOutByInterface(ByVal KeyObject As Integer, ByVal ID_BusIN As Integer, ByRef CatalogueBTBus As List(Of CyneVex.CatalogueBTBus)) As enListAllowBusOutByInterface
        If lcBusy Then
            Return enListAllowBusOutByInterface.enBusy
        End If

        Return ACTListAllowBusOutByInterface(KeyObject, ID_BusIN, CatalogueBTBus)
    End Function

    ''' <summary>
    ''' Ricerca bus di uscita possibili data un'interfaccia che lo prende in ingresso
    ''' </summary>
    Private Function ACTListAllowBusOutByInterface(ByVal KeyObject As Integer, ByVal ID_BusIN As Integer, ByRef CatalogueBTBus As List(Of CyneVex.CatalogueBTBus)) As enListAllowBusOutByInterface
        ' Works in three steps. It loads the whole bus catalogue through ACTListBusCatalogue,
        ' called directly so no second busy check is made. It then picks the lcDT_AS_BUS_INTERFACE
        ' rows matching both KeyObject and ID_BusIN. Finally it looks up each row's ID_BUS_OUT in
        ' that catalogue and collects the matching buses.
        Ins2Log("ListAllowBusOutByInterface", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ACTListAllowBusOutByInterface", "Lib not Init")
                Return enListAllowBusOutByInterface.enLibNotInit
            End If

            ' The result list is reset once initialisation is confirmed, so each later path that
            ' does not throw hands back a list, empty when no bus is available.
            CatalogueBTBus = New List(Of CyneVex.CatalogueBTBus)
            Dim AllBuses As List(Of CyneVex.CatalogueBTBus) = Nothing
            '001.00
            Dim _EnListBusesByInt As enRetriveListBusCatalogue = ACTListBusCatalogue(AllBuses)
            ' Maps the catalogue outcome: enNodata becomes enNoBusAvailable, and any other
            ' non-success code becomes enGenericError.
            If _EnListBusesByInt = enRetriveListBusCatalogue.enNoError Then
                '002.00
                Dim _Res = From registro In lcDT_AS_BUS_INTERFACE.AsEnumerable() Where (registro.Field(Of Integer)("KEY_OBJECT") = KeyObject And registro.Field(Of Integer)("ID_BUS_IN") = ID_BusIN) Select registro
                ' The filter uses And, not AndAlso, so both KEY_OBJECT and ID_BUS_IN are read on
                ' every row. A DBNull in either makes Field(Of Integer) throw when Count runs the
                ' query, ending in enGenericError.
                If _Res.Count > 0 Then
                    For Each _Riga As DataRow In _Res
                        ' An ID_BUS_OUT absent from the catalogue adds nothing, while repeated
                        ' association rows or repeated Id_Bus values add the bus more than once.
                        ' Example: rows with ID_BUS_OUT 3 and 5 against a catalogue holding only
                        ' bus 3 give a one-item list and enNoError.
                        Dim ID_BUS_OUT As Integer = _Riga("ID_BUS_OUT")
                        '003.00
                        Dim _Busses = From Bus In AllBuses Where (Bus.Id_Bus = ID_BUS_OUT) Select Bus
                        If _Busses.Count > 0 Then
                            For Each _Bus In _Busses
                                CatalogueBTBus.Add(_Bus)
                            Next
                        End If
                    Next
                    ' Association rows existed but none matched a catalogue bus; this is reported
                    ' the same way as having no rows at all.
                    If CatalogueBTBus.Count = 0 Then
                        Return enListAllowBusOutByInterface.enNoBusAvailable
                    End If
                    'Qua ho "AllBuses()", tutti i bus "Out" Trovato
                    Return enListAllowBusOutByInterface.enNoError
                Else
                    Return enListAllowBusOutByInterface.enNoBusAvailable
                End If
            ElseIf _EnListBusesByInt = enRetriveListBusCatalogue.enNodata Then
                Return enListAllowBusOutByInterface.enNoBusAvailable
            Else
                Return enListAllowBusOutByInterface.enGenericError
            End If
        Catch ex As Exception
            Ins2Log("ACTListAllowBusOutByInterface", ex.ToString)
            ' Besides logging, the exception path asks lcSqlConnector to roll back its project
            ' transaction before returning enGenericError.
            lcSqlConnector.RollbackTransaction4Project()
            Return enListAllowBusOutByInterface.enGenericError
        End Try
    End Function

#End Region

#Region "Sistemi"
    ''' <summary>
    ''' Elenca i sistemi possibili per un determinato ID_BUS
    ''' </summary>
    Public Function ListAllowedSystem4Bus(ByVal ID_BUS As Integer, ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enListAllowedSystem4Bus
        ' Returns enBusy without touching Systems while lcBusy is set.
        If lcBusy Then
            Return enListAllowedSystem4Bus.enBusy
        End If
        Return ACTListAllowedSystem4Bus(ID_BUS, Systems)
    End Function

    ''' <summary>
    ''' Elenca i sistemi possibili per un determinato ID_BUS
    ''' </summary>
    Private Function ACTListAllowedSystem4Bus(ByVal ID_BUS As Integer, ByRef Systems As List(Of CyneVex.CatalogueBTSystem)) As enListAllowedSystem4Bus
        ' Inner-joins the lcDT_AS_BUS_SYSTEM rows for ID_BUS with lcDT_EN_SYSTEM on ID_SYSTEM and
        ' converts each joined system row. Association rows naming an ID_SYSTEM missing from
        ' lcDT_EN_SYSTEM are dropped, a system listed twice for the bus appears twice, and output
        ' follows the association table's order.
        Ins2Log("ACTListAllowedSystem4Bus", "========= Start procedure =========")
        Try
            If Not (lcLibInit) Then
                Ins2Log("ACTListAllowedSystem4Bus", "Lib not Init")
                Return enListAllowedSystem4Bus.enLibNotInit
            End If

            ' Reset before the query, so enNoSystemFound always comes with an empty list.
            Systems = New List(Of CyneVex.CatalogueBTSystem)

            Ins2Log("ACTListAllowedSystem4Bus", String.Format("For ID_BUS:{0}", ID_BUS))

            Dim _Res = From registro In lcDT_AS_BUS_SYSTEM.AsEnumerable()
                       Where (registro.Field(Of Integer)("ID_BUS") = ID_BUS)
                       Join re In lcDT_EN_SYSTEM.AsEnumerable()
                       On registro.Field(Of Integer)("ID_SYSTEM") Equals re.Field(Of Integer)("ID_SYSTEM")
                       Select re
            ' No match reports enNoSystemFound, not the enNodata used by the other system lookups.
            ' A DBNull ID_BUS or ID_SYSTEM in either table makes Field(Of Integer) throw here and
            ' ends in enGenericError.
            If _Res.Count > 0 Then
                For Each _Riga As DataRow In _Res
                    Dim _Sys As New CyneVex.CatalogueBTSystem
                    If Not IsDBNull(_Riga("ID_SYSTEM")) Then _Sys.ID_System = _Riga("ID_SYSTEM")
                    If Not IsDBNull(_Riga("Name")) Then _Sys.Name = _Riga("Name")
                    If Not IsDBNull(_Riga("DESCR")) Then _Sys.Desc = _Riga("DESCR")
                    If Not IsDBNull(_Riga("XML_KEY_SYSTEM")) Then _Sys.Type = _Riga("XML_KEY_SYSTEM")
                    If Not IsDBNull(_Riga("SYS_MODOBJ")) Then _Sys.ModObj = _Riga("SYS_MODOBJ")
                    Systems.Add(_Sys)
                Next
                Ins2Log("ACTListAllowedSystem4Bus", String.Format("For ID_BUS:{0} found bu:{1}", ID_BUS, Systems.Count))
                Return enListAllowedSystem4Bus.enNoError
            Else
                Ins2Log("ACTListAllowedSystem4Bus", String.Format("For ID_BUS:{0} no systems found", ID_BUS))
                Return enListAllowedSystem4Bus.enNoSystemFound
            End If

        Catch ex As Exception
            Ins2Log("ACTListAllowedSystem4Bus", ex.ToString)
            Return enListAllowedSystem4Bus.enGenericError
        End Try
    End Function
#End Region

#End Region

#Region "Varie"
#Region "DEVICE"

    ''' <summary>
    ''' Device catalogue entry point with the same busy guard as the other lookups; the work is done
    ''' in ACTListDevicesCatalogue.
    ''' </summary>
    Public Function ListDevicesCatalogue(ByRef Devices As List(Of CyneVex.CatalogueBTDevice)) As enRetriveListDevicesCatalogue
        If lcBusy Then
            Return enRetriveListDevicesCatalogue.enBusy
        End If
        Return ACTListDevicesCatalogue(Devices)
    End Function
#End Region
#End Region
#End Region

End Class
