' Wraps the catalogue and project databases behind an API that returns status codes. Init checks
' both database files, opens them through a SqlConnector, loads the static catalogue tables into
' DataTable fields and resets the in-memory caches. Cleanup closes the connections again. Each
' public function gives up with a busy result while lcBusy is set, and the query functions hand
' off to private ACT counterparts, which refuse to work until a successful Init has set lcLibInit.
' The slot-enabling and automatic-addressing calls check their IDs against the loaded system table
' and keep per-system settings in two in-memory lists, while device lookups are served from a
' cache list or loaded and then cached.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.Data
Imports CalraVia.Magrathea.DataManager.SystemEnum
Imports Ricerca
Imports CalraVia.Core
Imports CalraVia.Core.Asynch
Imports CalraVia.Common
Imports CyneVex
Imports System.Linq.Enumerable

Partial Public Class ConnectorInterface
    ''' <summary>
    ''' Init creates a new connector on every call, and it holds both database connections. Cleanup
    ''' closes them, and Init closes the ones it already opened when a later step fails.
    ''' </summary>
    Private lcSqlConnector As SqlConnector
    Private lcLogger As BtLogger = Nothing
    ''' <summary>
    ''' True only after an Init in which every step succeeded. Each ACT method returns its
    ''' enLibNotInit code while this is False.
    ''' </summary>
    Private lcLibInit As Boolean = False
    Private Shared lcValidationXML_DTD As Boolean

    Private WithEvents lcSettings As XmlReaderSettings

    Const lccTEMP_CTRL As String = "TEMP_CTRL"             'BTclass.MH_FUNCTION.TEMP_CTRL

    Private lcNoUpdateDB As Boolean = False
    ''' <summary>
    ''' Each public function checks this before anything except logging, then returns its enBusy
    ''' code (Cleanup returns False) and changes no state.
    ''' </summary>
    Private lcBusy As Boolean = False

    Private lcFileMHZ2Exp As String
    Private lcIsAsync As Boolean               'Flag per indicare se l'operazione viene eseguita in modalita asincrona
    Private lcIsInsertMHZ As Boolean           'Flag per indicare che è stato richiamato il servizio InsertMHZ
    Private lcIsImportMHZinAction As Boolean    'Flag per indicare la variabile IsImportMHZ è in ACT
    Private lcIsExportMHZinAction As Boolean    'Flag per indicare la variabile IsExportMHZ è in ACT

    Private lcWarningImportMHZ As List(Of String)

    ''' <summary>
    ''' Holds static catalogue data. Init passes thirteen of these tables to LoadStaticData, and the
    ''' slot and addressing checks query lcDT_EN_SYSTEM by ID_SYSTEM.
    ''' </summary>
    Private lcDT_EN_DEVICE As DataTable 'EN_DEVICE
    Private lcDT_EN_KEY_OBJECT As DataTable 'EN_KEY_OBJECT
    Private lcDT_EN_BUS As DataTable 'EN_BUS
    Private lcDT_EN_SYSTEM As DataTable 'EN_SYSTEM
    Private lcDT_CONFIG_MODEbyID_DEVICE As DataTable
    Private lcDT_AS_DEVICE_SYSTEM As DataTable
    Private lcDT_AS_KEY_OBJECT_SYSTEM_BUS As DataTable
    Private lcDT_EN_CONV_RULE As DataTable
    Private lcDT_RT_ROOM_TYPE As DataTable
    Private lcDT_RT_FLOOR_TYPE As DataTable
    Private lcDT_RT_BOX_TYPE As DataTable
    Private lcDT_AS_HIDDEN_KCONF As DataTable
    Private lcDT_AS_BUS_INTERFACE As DataTable
    Private lcDT_EN_ICON As DataTable
    Private lcDT_AS_ICON_KO As DataTable
    Private lcDT_AS_BUS_SYSTEM As DataTable

    ''' <summary>
    ''' ACTSlotEnabling inserts or updates one entry per IdSystem and ID_Family pair. Init replaces
    ''' this list with an empty one, so a re-Init drops earlier settings.
    ''' </summary>
    Private lcListSlotEnabling As List(Of cSlotEnabling) = New List(Of cSlotEnabling)
    ''' <summary>
    ''' ACTAutomaticAddressing keeps one entry per IdSystem here, and Init also empties this list.
    ''' </summary>
    Private lcListAutomaticAddressing As List(Of cAutomaticAddressing) = New List(Of cAutomaticAddressing)

    Private lcID_APARTMENT As Int32 = 0


    Private lcProjectGuid As Guid

    Private lcDefaultID_RT_ROOM As Integer = 1
    Private lcDefaultID_RT_BOX As Integer = 0

    Private lcDict_ROOMS As Dictionary(Of Integer, Integer)
    Private lcDict_BOXES As Object = New Dictionary(Of Integer, Integer)
    Private lcDict_BUSES As Dictionary(Of Integer, Integer)
    Private lcDict_SYSTEMS As Dictionary(Of Integer, Integer)
    Private lcDict_COLLECTION As Dictionary(Of Integer, Integer)
    Private lcDict_ITEM As Dictionary(Of Integer, Integer)

    Private lcList_Id_OBJECT As List(Of cRT_OBJECT)

    'Cache in uso nella classe
    Private lcCacheCatalogDevice As List(Of CatalogueBTDevice)     'Lista staticadei dispositivi BTCatalog del catalogo
    Private lcCacheCatalogKeyObject As List(Of CatalogueKeyObject)    'Lista statica degli oggetti BTCatalog  del catalogo
    Private lcCacheCatalogKeyObjectbyIDDevice As List(Of CatalogueKeyObject)    'Lista statica degli oggetti BTCatalog  del catalogo filtrati per deveice
    ''' <summary>
    ''' Exposed unchanged through the BTInstallation property. It stays Nothing until it is
    ''' assigned.
    ''' </summary>
    Private lcCacheBTInstallation As CyneVex.BTInstallation = Nothing 'Cache degli impiant BTInstallation per poter accedere con velocità
    ''' <summary>
    ''' Exposed unchanged through the BTFlatPlant property, so callers receive this same collection
    ''' object.
    ''' </summary>
    Private lcCacheBtDevice As SafeObservableCollection(Of BTDevice) = Nothing 'Cache dei device BTDevice per poter accedere con velocità


    ''' <summary>
    ''' Each constant holds the numeric value of the Finish member of its step enumeration.
    ''' </summary>
    Private Const lccTotStepImport As Integer = enStepImport.Finish
    Private Const lccTotStepExport As Integer = enStepExport.Finish

#Region "Properties"
    ''' <summary>
    ''' Defaults to the application directory. Init returns enNoDBCatalogue if no file exists at
    ''' this path when it runs, so set the path before calling Init.
    ''' </summary>
    Public Property DBPathMHCatalogue As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "MHCatalogue.db")

    Public Property DBPathMHPrj As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "MHPrj.db")

    ''' <summary>
    ''' Init copies Logging and PathLogging into the SqlConnector, so changes made after Init do not
    ''' reach the existing connector.
    ''' </summary>
    Public Property Logging As Integer = 0

    Public Property PathLogging As String = My.Application.Info.DirectoryPath

    Public Property PathWorking As String = My.Application.Info.DirectoryPath

    ''' <summary>
    ''' Reports lcLibInit. A busy Init, or one that stops on a missing file, leaves the value from
    ''' before unchanged.
    ''' </summary>
    Public ReadOnly Property LibStatus() As Boolean
        Get
            Return lcLibInit
        End Get
    End Property

    'Interfaccia con la serie di device, della flat plant scelta
    Public ReadOnly Property BTFlatPlant() As SafeObservableCollection(Of BTDevice)
        Get
            Return lcCacheBtDevice
        End Get
    End Property

    Public ReadOnly Property BTInstallation() As CyneVex.BTInstallation
        Get
            Return lcCacheBTInstallation
        End Get
    End Property

#End Region 'Properties

#Region "Events"
    Public Event AsyncResult As AsyncResultEventHandler

    Public Event ProgressMHZState As ProgressMHZStateEventHandler
#End Region

    Private lcWorkerImport As BackgroundWorker
    Private lcWorkerExport As BackgroundWorker

#Region "Subtime configurazione render engine - automatic addressing - logica sistemista"

    ''' <summary>
    ''' While not busy, returns whatever ACTSlotEnabling decides, so a call made before Init
    ''' receives enLibNotInit.
    ''' </summary>
    Public Function SlotEnabling(ByVal Mode As Boolean, ByVal IdSystem As Integer, ByVal ID_Family As Integer) As enSlotEnabling

        If lcBusy Then
            Return enSlotEnabling.enBusy
        End If

        Dim Risultato As enSlotEnabling = ACTSlotEnabling(Mode, IdSystem, ID_Family)

        Return Risultato

    End Function

    ''' <summary>
    ''' Runs its checks in this order: library initialised, IdSystem present in lcDT_EN_SYSTEM,
    ''' families readable, ID_Family among them. The first check that fails picks the return code.
    ''' For example, SlotEnabling(True, 3, 7) with valid IDs adds an entry with Mode True. A later
    ''' SlotEnabling(False, 3, 7) finds that entry and sets its Mode to False, so the list still
    ''' holds one entry for the pair.
    ''' </summary>
    Private Function ACTSlotEnabling(ByVal Mode As Boolean, ByVal IdSystem As Integer, ByVal ID_Family As Integer) As enSlotEnabling


        Ins2Log("ACTSlotEnabling", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ACTSlotEnabling", "Lib not Init")
                Return enSlotEnabling.enLibNotInit
            End If


            ' A deferred LINQ query that runs when Count is read. Comparing the Object field to an
            ' Integer relies on late binding.
            Dim rowFind = From dr In lcDT_EN_SYSTEM _
            Where dr("ID_SYSTEM") = IdSystem _
            Select dr

            If rowFind.Count > 0 Then

                'Controllo se il codice Famiglia è attivo leggendo i dal catalogo
                Dim ListCatalogueBTFamily As New List(Of CatalogueBTFamily)
                ' Called on every request. Any result other than enNoError is reported to the
                ' caller as enNoData, not as a family error.
                Dim Result As enListFamilies = ListFamilies(ListCatalogueBTFamily)

                If Result = enListFamilies.enNoError Then
                    Dim rowFindFamily = From dr In ListCatalogueBTFamily _
                   Where dr.ID_Family = ID_Family _
                   Select dr

                    If rowFindFamily.Count > 0 Then

                        'Controllo se esiste l'id sistema ed il sub sistema 
                        Dim rowFindSlot = From dr In lcListSlotEnabling _
                    Where dr.IdSystem = IdSystem AndAlso _
                    dr.ID_Family = ID_Family _
                    Select dr

                        ' Insert only when no entry exists for the pair. Since only this method
                        ' adds entries, each pair appears at most once.
                        If rowFindSlot.Count = 0 Then

                            Dim sL As New cSlotEnabling
                            sL.ID_Family = ID_Family
                            sL.Mode = Mode
                            sL.IdSystem = IdSystem

                            Ins2Log("ACTSlotEnabling", String.Format("Insert IdSystem:{0} ID_Family:{1} to Mode:{2}", IdSystem, ID_Family, Mode))
                            lcListSlotEnabling.Add(sL)
                        Else

                            ' The matched entries are the list's own objects, so setting Mode here
                            ' changes the stored setting in place.
                            For Each ElSlot As cSlotEnabling In rowFindSlot
                                Ins2Log("ACTSlotEnabling", String.Format("Update for IdSystem:{0} ID_Family:{1} to Mode:{2}", IdSystem, ID_Family, Mode))
                                ElSlot.Mode = Mode
                            Next
                        End If
                        Return enSlotEnabling.enNoError
                    Else
                        Return enSlotEnabling.enIdFamilyError
                    End If
                Else
                    Return enSlotEnabling.enNoData
                End If
            Else
                Return enSlotEnabling.enIdSystemError
            End If

        Catch ex As Exception
            ' Any exception is logged with its full text and turned into enGenericError, so no
            ' exception reaches the caller.
            Ins2Log("ACTSlotEnabling", ex.ToString)

            Return enSlotEnabling.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Follows the same busy-then-ACT pattern as SlotEnabling.
    ''' </summary>
    Public Function AutomaticAddressing(ByVal Mode As Boolean, ByVal IdSystem As Integer) As enAutomaticAddressing

        If lcBusy Then
            Return enAutomaticAddressing.enBusy
        End If

        Dim Risultato As enAutomaticAddressing = ACTAutomaticAddressing(Mode, IdSystem)

        Return Risultato

    End Function

    ''' <summary>
    ''' Only P500 and P500EXT are accepted, and this is checked before the system table is queried.
    ''' For example, AutomaticAddressing(True, enSystem.P500) right after Init inserts one entry
    ''' with Mode True, while any other system ID returns enSystemTypeError and leaves the list
    ''' untouched.
    ''' </summary>
    Private Function ACTAutomaticAddressing(ByVal Mode As Boolean, ByVal IdSystem As Integer) As enAutomaticAddressing

        Ins2Log("ACTAutomaticAddressing", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ACTAutomaticAddressing", "Lib not Init")
                Return enAutomaticAddressing.enLibNotInit
            End If

            'Verifica che il sistema sia un p500 o p500 extented
            Select Case IdSystem
                Case enSystem.P500, enSystem.P500EXT
                    'OK
                Case Else
                    Return enAutomaticAddressing.enSystemTypeError
            End Select

            Dim rowFind = From dr In lcDT_EN_SYSTEM _
                Where dr("ID_SYSTEM") = IdSystem _
                Select dr


            If rowFind.Count > 0 Then

                'Controllo se esiste l'id sistema
                Dim rowFindAutomaticAddressing = From dr In lcListAutomaticAddressing _
                   Where dr.IdSystem = IdSystem _
                   Select dr

                ' At most one entry per IdSystem. Repeated calls only overwrite Mode.
                If rowFindAutomaticAddressing.Count = 0 Then
                    Dim aA As New cAutomaticAddressing
                    aA.Mode = Mode
                    aA.IdSystem = IdSystem

                    Ins2Log("ACTAutomaticAddressing", String.Format("Insert IdSystem:{0} to Mode:{1}", IdSystem, Mode))
                    lcListAutomaticAddressing.Add(aA)
                Else

                    For Each ElAutomaticAddressing As cAutomaticAddressing In rowFindAutomaticAddressing
                        Ins2Log("ACTAutomaticAddressing", String.Format("Update for IdSystem:{0} to Mode:{1}", IdSystem, Mode))
                        ElAutomaticAddressing.Mode = Mode
                    Next
                End If
                Return enAutomaticAddressing.enNoError

            Else
                ' An accepted system type that is missing from lcDT_EN_SYSTEM also gets
                ' enSystemTypeError, the same code as a rejected type.
                Return enAutomaticAddressing.enSystemTypeError
            End If

        Catch ex As Exception
            Ins2Log("ACTAutomaticAddressing", ex.ToString)

            Return enAutomaticAddressing.enGenericError
        End Try
    End Function

#End Region


#Region "Subtime create project and DB"
    ''' <summary>
    ''' Se il valore di Return è enNoError, l'inizializzazione è avvenuta correttamente
    ''' </summary>
    Public Function Init() As enResultInit
        ' Runs on every call, before the busy check.
        InitLogging()

        Ins2Log("Init", "========= Start procedure =========")

        If lcBusy Then
            Return enResultInit.enBusy
        End If

        'Check file mhcatalogue.db
        If Not File.Exists(_DBPathMHCatalogue) Then
            Ins2Log("Init", "DB catalogue not found")
            Return enResultInit.enNoDBCatalogue
        End If

        'Check file mhprj.db
        If Not File.Exists(_DBPathMHPrj) Then
            Ins2Log("Init", "DB project not found")
            Return enResultInit.enNoNoDBProject
        End If

        lcLibInit = False
        Try
            ' The new connector takes the place of any earlier one. Connections held by the
            ' previous connector are closed by Cleanup, not here.
            lcSqlConnector = New SqlConnector()
        Catch ex As Exception
            Ins2Log("Init", "Error during new SqlConnector")
            Return enResultInit.enSqlConnectorError
        End Try
        ' The logging settings are copied before the connector's own Init, so that Init can
        ' already log with them.
        lcSqlConnector.Logging = _Logging
        lcSqlConnector.PathLogging = _PathLogging
        If Not lcSqlConnector.Init() Then
            Ins2Log("Init", "Error during init SqlConnector")
            Return enResultInit.enErrorInitSqlConnector
        End If

        If Not lcSqlConnector.OpenConnectionCatalogue(_DBPathMHCatalogue) Then
            Ins2Log("Init", "Error during open db catalogue")
            Return enResultInit.enErrorOpenDBCatalogue
        End If

        If Not lcSqlConnector.OpenConnectionProject(_DBPathMHPrj) Then
            Ins2Log("Init", "Error during open db project")
            ' Only the catalogue connection is open at this point, so it is the only one closed
            ' before returning.
            lcSqlConnector.CloseConnectionCatalogue()
            Return enResultInit.enErrorOpenDBProject
        End If

        ' The listed DataTable fields receive the static tables through these arguments. On
        ' failure both connections are closed, so no database stays open.
        If Not lcSqlConnector.LoadStaticData(lcDT_EN_DEVICE, lcDT_EN_KEY_OBJECT, lcDT_EN_BUS, lcDT_EN_SYSTEM, lcDT_CONFIG_MODEbyID_DEVICE, lcDT_AS_DEVICE_SYSTEM, lcDT_AS_KEY_OBJECT_SYSTEM_BUS, lcDT_EN_CONV_RULE, lcDT_AS_HIDDEN_KCONF, lcDT_AS_BUS_INTERFACE, lcDT_EN_ICON, lcDT_AS_ICON_KO, lcDT_AS_BUS_SYSTEM) Then
            Ins2Log("Init", "Error during loading static data")
            lcSqlConnector.CloseConnectionCatalogue()
            lcSqlConnector.CloseConnectionProject()
            Return enResultInit.enErrorLoadingStaticData
        End If

        ' Empty caches and settings lists take the place of those from a previous session, so
        ' cached catalogue devices are loaded again on demand.
        lcCacheCatalogDevice = New List(Of CatalogueBTDevice)
        lcCacheCatalogKeyObject = New List(Of CatalogueKeyObject)
        lcCacheCatalogKeyObjectbyIDDevice = New List(Of CatalogueKeyObject)
        lcListSlotEnabling = New List(Of cSlotEnabling)
        lcListAutomaticAddressing = New List(Of cAutomaticAddressing)

        Ins2Log("Init", "Procedure OK")

        ' Set only after every step has succeeded. An early return once the connector is being
        ' replaced leaves lcLibInit False, so a failed re-Init reports the library as not initialised.
        lcLibInit = True
        Return enResultInit.enNoError

    End Function

    ''' <summary>
    ''' Chiude le connessioni della classe SqlConnector
    ''' </summary>
    ''' <history>
    '''     20120708
    '''     20130504 1. Termina le classi SqlConnector
    ''' </history>
    Public Function Cleanup() As Boolean
        Ins2Log("Cleanup", "========= Start procedure =========")

        ' A busy call leaves the connections and lcLibInit unchanged.
        If lcBusy Then
            Return False
        End If

        If Not lcSqlConnector Is Nothing Then

            If Not lcSqlConnector.CloseConnectionCatalogue() Then
            End If

            If Not lcSqlConnector.CloseConnectionProject() Then
            End If

            Ins2Log("Cleanup", "Procedure Ok")
            ' The logger is released only when a connector exists.
            lcLogger = Nothing

        End If
        ' Cleared even when Init never created a connector, so Cleanup before Init simply returns
        ' True.
        lcLibInit = False
        Return True
    End Function


#End Region



#Region "Public use"
    'Restituisce il dettaglio di un device di catalogo in termini di classe CatalogueBTDevice
    Public Function RetriveDeviceCatalogueDetail(ByVal DeviceCode As String, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetail

        If lcBusy Then
            Return enRetriveDeviceCatalogueDetail.enBusy
        End If

        ' Unique is handed to the ACT method by reference, so the caller receives the uniqueness
        ' value that GetID_Device sets.
        Dim Risultato As enRetriveDeviceCatalogueDetail = ACTRetriveDeviceCatalogueDetail(DeviceCode, Device, Unique)

        Return Risultato
    End Function

    ''' <summary>
    ''' Each helper called here reports success as -1. The flow is: resolve the code to an ID,
    ''' return the cached device if present, otherwise load it from the database and cache it. Any
    ''' other helper result becomes enNodata.
    ''' </summary>
    Private Function ACTRetriveDeviceCatalogueDetail(ByVal DeviceCode As String, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetail

        Ins2Log("RetriveDeviceCatalogueDetail", "========= Start procedure =========")

        Try

            If Not lcLibInit Then
                Ins2Log("RetriveDeviceCatalogueDetail", "Lib not Init")
                Return enRetriveDeviceCatalogueDetail.enLibNotInit
            End If

            Dim lId_Device As Integer
            Dim lRowResult As List(Of DataRow) = Nothing
            Dim lDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim lDs As DataSet = Nothing
            Dim lDevice As CatalogueBTDevice = Nothing
            Dim lResultInt As Integer

            ' DeviceCode is the only key in the search dictionary.
            lDict.Add("DeviceCode", DeviceCode)

            Ins2Log("RetriveDeviceCatalogueDetail", "Find Id_Device with DeviceCode:" & DeviceCode)
            lResultInt = GetID_Device(lDict, lRowResult, Unique)
            If lResultInt = -1 Then

                ' When several rows match the code, the ID_DEVICE of the first row is used.
                lId_Device = lRowResult(0).Item("ID_DEVICE")
                'Verifica se il codice device è presente in cache
                lResultInt = GetCatalogueDeviceFromCache(lId_Device, lDevice)
                If lResultInt = -1 Then
                    Ins2Log("RetriveDeviceCatalogueDetail", "Get ID_Device:" & lId_Device & " found in cache")
                    ' A cache hit returns without any database read for the device detail.
                    Device = lDevice
                    Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
                    Return enRetriveDeviceCatalogueDetail.enNoError
                End If

                Ins2Log("RetriveDeviceCatalogueDetail", "Get DB Data for ID_Device:" & lId_Device)
                lDict.Clear()
                ' The Integer ID is stored in the String-valued dictionary as its text form.
                lDict.Add("Id_Device", lId_Device)

                'Recupera in risultato dell'action
                lResultInt = ActionRetriveCatalogDevice(lDict, Device)
                If lResultInt = -1 Then
                    ' Caching the loaded device makes the next lookup of the same ID a cache hit.
                    lcCacheCatalogDevice.Add(Device)

                    Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
                    Return enRetriveDeviceCatalogueDetail.enNoError
                Else
                    'Non ho trovato il device
                    Ins2Log("RetriveDeviceCatalogueDetail", "No data")
                    Return enRetriveDeviceCatalogueDetail.enNodata
                End If
            Else
                'Non ho trovato il device
                Ins2Log("RetriveDeviceCatalogueDetail", "No data")
                ' When GetID_Device finds no match, Device is left as the caller passed it.
                Return enRetriveDeviceCatalogueDetail.enNodata
            End If

        Catch ex As Exception
            Ins2Log("RetriveDeviceCatalogueDetail", ex.ToString)

            Return enRetriveDeviceCatalogueDetail.enGenericError
        End Try
    End Function

    'Restituisce il dettaglio di un device di catalogo in termini di classe CatalogueBTDevice
    Public Function RetriveDeviceCatalogueDetail(ByVal ID_Device As Integer, ByRef Device As CatalogueBTDevice) As enRetriveDeviceCatalogueDetail

        If lcBusy Then
            Return enRetriveDeviceCatalogueDetail.enBusy
        End If

        ' Follows the same busy-then-ACT pattern as the lookup by code.
        Dim Risultato As enRetriveDeviceCatalogueDetail = ACTRetriveDeviceCatalogueDetail(ID_Device, Device)

        Return Risultato
    End Function

    ''' <summary>
    ''' Follows the same flow as the lookup by code but starts from an ID. GetID_Device still runs
    ''' first, so an ID not in the catalogue returns enNodata even when it is in the cache. The
    ''' uniqueness value from GetID_Device is discarded.
    ''' </summary>
    Private Function ACTRetriveDeviceCatalogueDetail(ByVal ID_Device As Integer, ByRef Device As CatalogueBTDevice) As enRetriveDeviceCatalogueDetail

        Dim lUniqueTrov As Boolean
        Ins2Log("RetriveDeviceCatalogueDetail", "========= Start procedure =========")

        Try

            If Not lcLibInit Then
                Ins2Log("RetriveDeviceCatalogueDetail", "Lib not Init")
                Return enRetriveDeviceCatalogueDetail.enLibNotInit
            End If

            Dim lRowResult As List(Of DataRow) = Nothing
            Dim lDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim lDs As DataSet = Nothing
            Dim lDevice As CatalogueBTDevice = Nothing
            Dim lResultInt As Integer

            ' The ID is converted to text because the dictionary holds String values.
            lDict.Add("Id_device", ID_Device)

            Ins2Log("RetriveDeviceCatalogueDetail", "Find Id_Device with ID_Device:" & ID_Device)
            lResultInt = GetID_Device(lDict, lRowResult, lUniqueTrov)

            If lResultInt = -1 Then
                ' The cache is checked only after the ID has been confirmed in the catalogue.
                lResultInt = GetCatalogueDeviceFromCache(ID_Device, lDevice)
                If lResultInt = -1 Then
                    Ins2Log("RetriveDeviceCatalogueDetail", "Get ID_Device:" & ID_Device & " found in cache")
                    Device = lDevice
                    Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
                    Return enRetriveDeviceCatalogueDetail.enNoError
                End If

                Ins2Log("RetriveDeviceCatalogueDetail", "Get DB Data for ID_Device:" & ID_Device)
                lDict.Clear()
                lDict.Add("Id_Device", ID_Device)

                'Recupera in risultato dell'action
                lResultInt = ActionRetriveCatalogDevice(lDict, Device)
                If lResultInt = -1 Then
                    ' The device is cached by the same list as the lookup by code, so the two
                    ' overloads share cache hits.
                    lcCacheCatalogDevice.Add(Device)

                    Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
                    Return enRetriveDeviceCatalogueDetail.enNoError
                Else
                    'Non ho trovato il device
                    Ins2Log("RetriveDeviceCatalogueDetail", "No data")
                    Return enRetriveDeviceCatalogueDetail.enNodata
                End If
            Else
                'Non ho trovato il device
                Ins2Log("RetriveDeviceCatalogueDetail", "No data")
                Return enRetriveDeviceCatalogueDetail.enNodata
            End If


        Catch ex As Exception
            Ins2Log("RetriveDeviceCatalogueDetail", ex.ToString)

            Return enRetriveDeviceCatalogueDetail.enGenericError
        End Try
    End Function


#If False Then ' a repeat: the build takes the one of ConnectorInterface.DeviceCatalogue.vb
    'Restituisce il dettaglio di un device di catalogo in termini di classe CatalogueBTDevice
    Public Function RetriveDeviceCatalogueDetail(ByVal DeviceCode As String, ByVal Id_system As Integer, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetail

        If lcBusy Then
            Return enRetriveDeviceCatalogueDetail.enBusy
        End If

        Dim Risultato As enRetriveDeviceCatalogueDetail = ACTRetriveDeviceCatalogueDetail(DeviceCode, Id_system, Device, Unique)

        Return Risultato

    End Function
#End If

#End Region

End Class
