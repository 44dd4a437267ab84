' Manages the systems and collections of the cached installation. Each public entry point returns
' a busy code while lcBusy is set, and otherwise hands over to a private ACT method of the same
' name. Each ACT method first checks lcLibInit and lcCacheBTInstallation. It then either walks the
' cached tree of buses, systems and collections or calls lcSqlConnector. Exceptions are logged
' through Ins2Log and mapped to a generic error code. Deleting a system runs all database steps in
' one project transaction and changes the in-memory caches only after the commit. Option Strict
' Off lets Integer results be compared directly with True and False.
Option Strict Off

Imports CalraVia.Magrathea.ConnectorInterface.JSON
Imports System.Xml.XPath
Imports CalraVia.Core
Imports CalraVia.Core.Asynch
Imports CyneVex
Imports SqlConnector

Partial Public Class ConnectorInterface

    '============================================================================
    ' OGGETTO PER LA GESTIONE DELL'APERTURA E DELLA CHIUSURA DEL DATABASE
    '============================================================================

    '============================================================================
    ' FLAG DI INIZIALIZZAZIONE DELLA LIBRERIA PER EVITARE CHIAMATE ERRATE
    '============================================================================

    '============================================================================
    ' FLAG PER LA GESTIONE CONCORRENZIALE DELLE OPERAZIONI
    '============================================================================
    '============================================================================
    ' FLAG PER LA GESTIONE DEL PROGETTO CORRENTE
    '============================================================================

    Private Function ACTNewSystem(ByVal Id_System As Integer, ByVal User_Descr As String, ByRef ID_RT_System As Integer) As enNewSystem
        ' Picks the runtime bus for a new system, then creates the system. It tries the buses
        ' already in the installation first, then buses from the catalogue, which are added to the
        ' installation through ACTNewBus. Unlike the public entry points, it does not test lcBusy
        ' itself.
        Dim wId_Bus As Integer
        Dim wLevel As Integer

        Ins2Log("NewSystem", "========= Start procedure =========")
        Try

            ' wId_Bus_Ok holds a runtime bus ID (ID_RT_Bus), not the catalogue Id_Bus used for
            ' validation; 0 means no bus has been chosen yet.
            Dim wId_Bus_Ok As Integer = 0
            Dim wResult As Integer

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("NewSystem", "Lib not Init")
                Return enNewSystem.enLibNotInit
            End If

            'Verify if Projet Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("NewSystem", "Project not Init")
                Return enNewSystem.enProjectNotinitialise
            End If


            'Recupero il bus Light che ho in configurazione
            For Each wBTBus As BTBus In (From b As BTBus In lcCacheBTInstallation.GetBTBuss().AsEnumerable()
                                         Select b)
                wId_Bus = wBTBus.Id_Bus
                wLevel = wBTBus.Level


                ' Each installed bus is validated against the system by its catalogue Id_Bus. The
                ' GoTo leaves the loop at the first bus that validates, so when two buses fit, the
                ' one earlier in GetBTBuss order is used.
                wResult = lcSqlConnector.ValidateSystembyBus(wId_Bus, Id_System)

                ' Compares an Integer with True; under Option Strict Off, True converts to -1 for
                ' this test.
                If wResult = True Then
                    wId_Bus_Ok = wBTBus.ID_RT_Bus
                    GoTo BusFound
                End If

            Next

' Reached both by the GoTo and by finishing the loop; only wId_Bus_Ok tells the two cases apart.
BusFound:
            'Se non ho trovato un bus con lo stesso ID di sistema vado a vedere se me ne passa uno quello giusto
            If wId_Bus_Ok = 0 Then 'Non l'ho trovato

                Dim wListCatalogueBTBus As List(Of CatalogueBTBus) = Nothing
                'cerco se posso assegnargli un altro bus
                Dim wRetVal As enRetriveListBusCatalogue = ACTListBusCatalogue(wListCatalogueBTBus)
                If wRetVal = enRetriveListBusCatalogue.enNoError Then

                    For Each wCatalogueBTBus As CatalogueBTBus In wListCatalogueBTBus

                        wResult = lcSqlConnector.ValidateSystembyBus(wCatalogueBTBus.Id_Bus, Id_System)

                        If wResult = True Then
                            Dim wEnNewBus As enNewBus
                            ' The first catalogue bus that validates is added through ACTNewBus,
                            ' with wId_Bus_Ok as its last argument, so its value afterwards is
                            ' whatever ACTNewBus leaves in it. If adding that bus fails, no later
                            ' catalogue bus is tried.
                            wEnNewBus = ACTNewBus(wCatalogueBTBus.Id_Bus, User_Descr, wId_Bus_Ok)
                            If wEnNewBus = enNewBus.enNoError Then
                                'Ok ho trovato un bus che non è "occupato"
                                Exit For
                            Else
                                'Significa che non ho trovato un bus compatibile
                                Return enNewSystem.enSystemNotCompatible
                            End If
                        End If

                    Next

                Else
                    Return enNewSystem.enSystemNotCompatible
                End If
            End If

            ' Hands over to the four-argument overload, whose result becomes this method's result.
            ' If no catalogue bus validated, the loop above ends without returning, and the
            ' overload still runs with wId_Bus_Ok at 0.
            ACTNewSystem = ACTNewSystem(wId_Bus_Ok, Id_System, User_Descr, ID_RT_System)

        Catch ex As Exception    ' Catturo l'eventuale errore.
            Ins2Log("NewSystem", ex.ToString())
            Return enNewSystem.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Only reads lcBusy and returns enBusy without writing a log line; nothing in this file sets
    ''' the flag, so the busy test and the ACT call are two separate steps.
    ''' </summary>
    Function UpdateSystem(ByVal ID_RT_SYSTEM As Integer, ByVal User_Descr As String) _
                                                                        As enUpdateSystem
        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enUpdateSystem.enBusy
        End If

        Return ACTUpdateSystem(ID_RT_SYSTEM, User_Descr)
    End Function

    ''' <summary>
    ''' Checks library and project state, then leaves the update to ACTUpdateSystemAction. A False
    ''' result maps to enErrorDuringUpdate and an exception to enGenericError.
    ''' </summary>
    Private Function ACTUpdateSystem(ByVal ID_RT_SYSTEM As Integer, ByVal User_Descr As String) _
                                                                        As enUpdateSystem
        Ins2Log("UpdateSystem", "========= Start procedure =========")
        Try

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("UpdateSystem", "Lib not Init")
                Return enUpdateSystem.enLibNotInit
            End If

            'Verify if Projet Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("UpdateSystem", "Project not Init")
                Return enUpdateSystem.enProjectNotinitialise
            End If

            Dim wResult As Integer

            wResult = ACTUpdateSystemAction(ID_RT_SYSTEM, User_Descr)

            ' Under Option Strict Off, False compares as 0, so a zero result counts as failure.
            If wResult = False Then
                Return enUpdateSystem.enErrorDuringUpdate
            End If

            Ins2Log("UpdateSystem", "Procedure Ok")
            Return enUpdateSystem.enNoError


        Catch ex As Exception    ' Catturo l'eventuale errore.
            Ins2Log("UpdateSystem", ex.ToString())
            Return enUpdateSystem.enGenericError
        End Try
    End Function

    Public Function ListSystem(ID_RT_BUS As Integer,
                               ByRef BTSystem As List(Of BTSystem)) As enListSystem

        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enListSystem.enBusy
        End If

        Return ACTListSystem(ID_RT_BUS, BTSystem)
    End Function

    ''' <summary>
    ''' Returns the systems of the bus whose ID_RT_Bus equals ID_RT_BUS. The ByRef list is replaced
    ''' only after both state checks pass. On enLibNotInit or enProjectNotinitialise the caller's
    ''' list is left as it was; on enNodata it is empty.
    ''' </summary>
    Private Function ACTListSystem(ByVal ID_RT_BUS As Integer,
                                   ByRef BTSystem As List(Of BTSystem)) As enListSystem

        Dim wListBTBus As SafeObservableCollection(Of BTBus)

        Ins2Log("ListSystem", "========= Start procedure =========")
        Try

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("ListSystem", "Lib not Init")
                Return enListSystem.enLibNotInit
            End If

            'Verify if Projet Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ListSystem", "Project not Init")
                Return enListSystem.enProjectNotinitialise
            End If

            'Creo la lista in uscita
            BTSystem = New List(Of BTSystem)

            wListBTBus = lcCacheBTInstallation.GetBTBuss()

            ' The query is deferred: Count runs it once and the For Each runs it again over the
            ' same bus list.
            Dim wListBTBusEnumetable = (From wCatalogueBTBus As BTBus In wListBTBus.AsEnumerable()
                                        Where wCatalogueBTBus.ID_RT_Bus = ID_RT_BUS
                                        Select wCatalogueBTBus)

            If wListBTBusEnumetable.Count = 0 Then
                Ins2Log("ListSystem", "ID_RT_BUS not found")
                Return enListSystem.enNodata
            End If

            ' Only the first matching bus is read, because the Return inside the loop ends the
            ' method after its systems are copied. A bus with no systems still yields enNoError
            ' with an empty list.
            For Each wBTBus As BTBus In wListBTBusEnumetable

                For Each wSystem As BTSystem In wBTBus.GetBTSystems

                    'Aggiungo alla lista
                    BTSystem.Add(wSystem)

                Next

                'Uscita forzata
                Return enListSystem.enNoError

            Next

            Return enListSystem.enNodata

        Catch ex As Exception    ' Catturo l'eventuale errore.
            Ins2Log("ListSystem", ex.ToString())
            Return enListSystem.enGenericError
        End Try
    End Function

    Public Function ReadSystem(ID_RT_SYSTEM As Integer,
                               ByRef BTSystem As BTSystem) As enReadSystem

        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enReadSystem.enBusy
        End If

        Return ACTReadSystem(ID_RT_SYSTEM, BTSystem)
    End Function

    ''' <summary>
    ''' Searches every bus for a system with the given ID_RT_System and returns the first match in
    ''' bus order. enNodata covers both an installation without buses and an ID that no bus holds;
    ''' the ByRef argument is left unchanged in those cases.
    ''' </summary>
    Private Function ACTReadSystem(ByVal ID_RT_SYSTEM As Integer,
                                   ByRef BTSystem As BTSystem) As enReadSystem

        Dim wListBTBus As SafeObservableCollection(Of BTBus)
        Dim wListBTSystem As SafeObservableCollection(Of BTSystem)

        Ins2Log("ReadSystem", "========= Start procedure =========")
        Try

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("ReadSystem", "Lib not Init")
                Return enReadSystem.enLibNotInit
            End If

            'Verify if Projet Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ReadSystem", "Project not Init")
                Return enReadSystem.enProjectNotinitialise
            End If

            wListBTBus = lcCacheBTInstallation.GetBTBuss()

            Dim wListBTBusEnumetable = (From wCatalogueBTBus As BTBus In wListBTBus.AsEnumerable()
                                        Select wCatalogueBTBus)

            If wListBTBusEnumetable.Count = 0 Then
                Ins2Log("ReadSystem", "BUS not found")
                Return enReadSystem.enNodata
            End If

            For Each wBTBus As BTBus In wListBTBusEnumetable

                wListBTSystem = wBTBus.GetBTSystems()
                Dim wListBTSystemEnumetable = (From wBTSystem_l As BTSystem In wListBTSystem.AsEnumerable()
                                             Where wBTSystem_l.ID_RT_System = ID_RT_SYSTEM
                                             Select wBTSystem_l)

                For Each wBTSystem As BTSystem In wListBTSystemEnumetable
                    If wBTSystem.ID_RT_System = ID_RT_SYSTEM Then
                        BTSystem = wBTSystem
                        Return enReadSystem.enNoError
                    End If
                Next
            Next

            ' Not Found
            Return enReadSystem.enNodata

        Catch ex As Exception    ' Catturo l'eventuale errore.
            Ins2Log("ReadSystem", ex.ToString())
            Return enReadSystem.enGenericError
        End Try
    End Function

    Function DeleteSystem(ID_RT_System As Integer) As enDeleteSystem
        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enDeleteSystem.enBusy
        End If

        Return ACTDeleteSystem(ID_RT_System)
    End Function

    ''' <summary>
    ''' Removes a system with its devices and their key objects, first from the database and then
    ''' from the caches. All deletes run inside one project transaction, and any failed delete rolls
    ''' the transaction back. The caches are changed only after a successful commit, so a
    ''' rolled-back call leaves them without this method's removals.
    ''' </summary>
    Private Function ACTDeleteSystem(ID_RT_System As Integer) As enDeleteSystem

        Dim wResult As Integer
        Dim wRemoved As Boolean
        ' wID_RT_Bus ends up as the bus of the last device deleted and stays 0 when the system had
        ' no devices; it is the only bus passed to UpdateCollection at the end.
        Dim wID_RT_Bus As Integer
        Dim wListBTBus As SafeObservableCollection(Of BTBus)

        Ins2Log("DeleteSystem", "========= Start procedure =========")

        Try
            Dim wDeviceRemoved As Boolean = False
            Dim wDeletedDevices As New List(Of BTDevice)

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("DeleteSystem", "Lib not Init")
                Return enDeleteSystem.enLibNotInit
            End If

            'Verify if Projet Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("DeleteSystem", "Project not Init")
                Return enDeleteSystem.enProjectNotinitialise
            End If

            ' A transaction that cannot be opened is reported as enDataInputError before anything
            ' is deleted.
            wResult = lcSqlConnector.BeginTransaction4Project()
            If wResult = False Then
                Return enDeleteSystem.enDataInputError
            End If

            ' With no device cache, the device pass is skipped and only the system record is
            ' deleted. wDeletedDevices then stays empty, so the cache loop after the commit never
            ' touches the Nothing reference.
            If Not lcCacheBtDevice Is Nothing Then

                ' The query is rebuilt on each pass and skips the devices already deleted in
                ' this transaction; they leave lcCacheBtDevice only after the commit. The GoTo
                ' leaves the For Each right after a device is deleted. The Do repeats until a
                ' pass deletes nothing.
                Do
                    wDeviceRemoved = False
                    Dim ListBTDevice = (From wBTDevice As BTDevice In lcCacheBtDevice.AsEnumerable()
                                        Where (wBTDevice.ID_RT_System = ID_RT_System) AndAlso Not wDeletedDevices.Contains(wBTDevice)
                                        Select wBTDevice)

                    If ListBTDevice.Count > 0 Then
                        For Each wBTDevice As BTDevice In ListBTDevice

                            ' A device with an output bus (ID_RT_Bus_Out above 0) has that bus
                            ' reset before its key objects and record are deleted.
                            If wBTDevice.ID_RT_Bus_Out > 0 Then
                                wResult = ResetBus(wBTDevice.ID_RT_Bus_Out)
                            End If

                            Dim wListBTKeyObject As SafeObservableCollection(Of KeyObject)
                            wListBTKeyObject = wBTDevice.GetKeyObjects

                            Dim wSqlConnRetValDeleteKeyObject As SqlConnector.enDeleteKeyObject

                            ' Key objects are deleted before their device. Any non-zero return
                            ' from DeleteKeyObject counts as failure and rolls back the
                            ' transaction, which also covers the earlier deletes of this call.
                            For Each wKeyObject As KeyObject In wListBTKeyObject
                                wSqlConnRetValDeleteKeyObject = lcSqlConnector.DeleteKeyObject(wKeyObject.ID_RT_Object)
                                If wSqlConnRetValDeleteKeyObject <> 0 Then
                                    wResult = lcSqlConnector.RollbackTransaction4Project()
                                    Return enDeleteSystem.enDataInputError
                                End If
                            Next

                            '2)Chiamare Delete Device su DB Access
                            Dim wSqlConnRetVal As enDeleteSystem
                            ' The result is held as enDeleteSystem, so any value other than
                            ' enNoError counts as failure and rolls back the whole transaction.
                            wSqlConnRetVal = lcSqlConnector.DeleteDevice(wBTDevice.ID_RT_Device)
                            If wSqlConnRetVal <> enDeleteSystem.enNoError Then
                                wResult = lcSqlConnector.RollbackTransaction4Project()
                                Return enDeleteSystem.enDataInputError
                            End If

                            '3)Variabile che mi dice di quale bus Devo aggiornare
                            wID_RT_Bus = wBTDevice.ID_RT_Bus
                            wDeviceRemoved = True

                            wDeletedDevices.Add(wBTDevice)

                            GoTo ExitForForeach
                        Next
                    End If

ExitForForeach:
                Loop While wDeviceRemoved

            End If


            Dim wRetVal As enDeleteSystem
            ' The system record is deleted last, after all its devices, still inside the same
            ' transaction.
            wRetVal = lcSqlConnector.DeleteSystem(ID_RT_System)
            If wRetVal <> enDeleteSystem.enNoError Then
                wResult = lcSqlConnector.RollbackTransaction4Project()
                Return enDeleteSystem.enDataInputError
            End If


            ' If the commit fails, a rollback is attempted only while the connector still reports
            ' a transaction in progress.
            wResult = lcSqlConnector.CommitTransaction4Project()
            If wResult = False Then
                If lcSqlConnector.TransactionInAction Then wResult = lcSqlConnector.RollbackTransaction4Project()
                Return enDeleteSystem.enDataInputError
            End If

            ' Deleted devices leave lcCacheBtDevice only now, after the commit, so a rollback
            ' above never removes them from the cache.
            For Each wDeletedDevice As BTDevice In wDeletedDevices
                lcCacheBtDevice.Remove(wDeletedDevice)
            Next

            wRemoved = False
            wListBTBus = lcCacheBTInstallation.GetBTBuss()
            ' The system is removed from the first bus that lists it. The Exit For right after
            ' Remove stops enumerating the collection just changed, and wRemoved then ends the
            ' outer loop too.
            For Each _BTBus As BTBus In wListBTBus
                Dim wListBTSystem As SafeObservableCollection(Of BTSystem)
                wListBTSystem = _BTBus.GetBTSystems()

                For Each _BTSystem As BTSystem In wListBTSystem
                    If _BTSystem.ID_RT_System = ID_RT_System Then
                        wListBTSystem.Remove(_BTSystem)
                        wRemoved = True
                        Exit For
                    End If
                Next

                If wRemoved = True Then
                    Exit For
                End If
            Next

            ' Calls the one-argument UpdateCollection with the bus of the last deleted device, or
            ' 0 when none was deleted.
            UpdateCollection(wID_RT_Bus)

            Return enDeleteSystem.enNoError

        Catch ex As Exception    ' Catturo l'eventuale errore.
            Ins2Log("DeleteSystem", ex.ToString())
            ' The rollback runs only if the connector still reports a transaction in progress. An
            ' exception raised during the cache updates after a successful commit therefore
            ' returns enGenericError with the database deletes already committed.
            If lcSqlConnector.TransactionInAction Then
                wResult = lcSqlConnector.RollbackTransaction4Project()
            End If
            Return enDeleteSystem.enGenericError
        End Try

    End Function

    Public Function UpdateCollection(ID_RT_COLLECTION As Integer, User_Descr As String) As enUpdateCollection

        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enUpdateCollection.enBusy
        End If

        Return ACTUpdateCollection(ID_RT_COLLECTION, User_Descr)
    End Function

    ''' <summary>
    ''' Follows the same steps as ACTUpdateSystem, with the work done by ACTUpdateCollectionAction;
    ''' a False result maps to enErrorDuringUpdate.
    ''' </summary>
    Private Function ACTUpdateCollection(ID_RT_COLLECTION As Integer, User_Descr As String) As enUpdateCollection
        Ins2Log("UpdateCollection", "========= Start procedure =========")
        Try

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("UpdateCollection", "Lib not Init")
                Return enUpdateCollection.enLibNotInit
            End If

            'Verify if Projet Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("UpdateCollection", "Project not Init")
                Return enUpdateCollection.enProjectNotinitialise
            End If

            Dim wResult As Integer

            wResult = ACTUpdateCollectionAction(ID_RT_COLLECTION, User_Descr)

            If wResult = False Then
                Return enUpdateCollection.enErrorDuringUpdate
            End If

            Ins2Log("UpdateCollection", "Procedure Ok")
            Return enUpdateCollection.enNoError


        Catch ex As Exception   ' Catturo l'eventuale errore.
            Ins2Log("UpdateCollection", ex.ToString())
            Return enUpdateCollection.enGenericError
        End Try

    End Function

    Function ListCollection(ID_RT_SYSTEM As Integer, ByRef BTCollection As List(Of BTCollection)) As enListCollection
        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enListCollection.enBusy
        End If

        Return ACTListCollection(ID_RT_SYSTEM, BTCollection)
    End Function

    ''' <summary>
    ''' Finds the system with ID_RT_SYSTEM across all buses and copies its collections into a fresh
    ''' list. The first matching system ends the search, and a system without collections still
    ''' returns enNoError with an empty list.
    ''' </summary>
    Private Function ACTListCollection(ID_RT_SYSTEM As Integer, ByRef BTCollection As List(Of BTCollection)) As enListCollection

        Dim wListBTBus As SafeObservableCollection(Of BTBus)

        Ins2Log("ListCollection", "========= Start procedure =========")
        Try

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("ListCollection", "Lib not Init")
                Return enListCollection.enLibNotInit
            End If

            'Verify if Project Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ListCollection", "Project not Init")
                Return enListCollection.enProjectNotinitialise
            End If

            'Check List of collection
            BTCollection = New List(Of BTCollection)

            wListBTBus = lcCacheBTInstallation.GetBTBuss()
            Dim wListBTBusEnumetable = (From wCatalogueBTBus As BTBus In wListBTBus.AsEnumerable()
                                        Select wCatalogueBTBus)

            ' An installation with no buses returns enNodata here without the "not found" log line
            ' written further down.
            If wListBTBusEnumetable.Count = 0 Then
                Return enListCollection.enNodata
            End If

            For Each wBTBus As BTBus In wListBTBusEnumetable

                Dim wListBTSystem As SafeObservableCollection(Of BTSystem)
                wListBTSystem = wBTBus.GetBTSystems()

                For Each wBTSystem As BTSystem In wListBTSystem

                    If wBTSystem.ID_RT_System = ID_RT_SYSTEM Then
                        For Each wCollection As BTCollection In wBTSystem.GetBTCollections()
                            BTCollection.Add(wCollection)
                        Next

                        Return enListCollection.enNoError
                    End If

                Next

            Next

            'Not Found
            Ins2Log("ListCollection", "ID_RT_SYSTEM not found")
            Return enListCollection.enNodata

        Catch ex As Exception    ' Catturo l'eventuale errore.
            Ins2Log("ListCollection", ex.ToString())
            Return enListCollection.enGenericError
        End Try

    End Function

    Function ReadCollection(ID_RT_Collection As Integer, ByRef BTCollection As BTCollection) As enReadCollection

        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enReadCollection.enBusy
        End If

        Return ACTReadCollection(ID_RT_Collection, BTCollection)

    End Function

    ''' <summary>
    ''' Walks buses, then systems, then collections, and returns the first collection whose
    ''' ID_RT_Collection matches. The search does not stop at a system boundary, so if two systems
    ''' held the same ID, the one reached first in bus and system order would be returned.
    ''' </summary>
    Private Function ACTReadCollection(ID_RT_Collection As Integer, ByRef BTCollection As BTCollection) As enReadCollection

        Dim wListBTBus As SafeObservableCollection(Of BTBus)

        Ins2Log("ReadCollection", "========= Start procedure =========")
        Try

            'Start procedure
            If lcLibInit = False Then
                Ins2Log("ReadCollection", "Lib not Init")
                Return enReadCollection.enLibNotInit
            End If

            'Verify if Projet Init
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ReadCollection", "Project not Init")
                Return enReadCollection.enProjectNotinitialise
            End If

            wListBTBus = lcCacheBTInstallation.GetBTBuss()

            Dim wListBTBusEnumetable = (From wCatalogueBTBus As BTBus In wListBTBus.AsEnumerable()
                                        Select wCatalogueBTBus)

            ' With no buses at all, enNodata is returned without a log line and the ByRef argument
            ' keeps its previous value.
            If wListBTBusEnumetable.Count = 0 Then
                Return enReadCollection.enNodata
            End If

            For Each wBTBus As BTBus In wListBTBusEnumetable

                Dim wListBTSystem As SafeObservableCollection(Of BTSystem)
                wListBTSystem = wBTBus.GetBTSystems()
                For Each wBTSystem As BTSystem In wListBTSystem
                    Dim wListBTCollection As SafeObservableCollection(Of BTCollection) = wBTSystem.GetBTCollections()

                    For Each wCollection As BTCollection In wListBTCollection
                        If wCollection.ID_RT_Collection = ID_RT_Collection Then
                            BTCollection = wCollection
                            Return enReadCollection.enNoError
                        End If
                    Next
                Next

            Next

            Ins2Log("ReadCollection", "ID_RT_Collection not found")
            Return enReadCollection.enNodata

        Catch ex As Exception    ' Catturo l'eventuale errore.
            Ins2Log("ReadCollection", ex.ToString())
            Return enReadCollection.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Refuses with enBusy while lcBusy is set; otherwise the ACT method does the listing and its
    ''' result is returned unchanged.
    ''' </summary>
    Function ListKeyObjectByCollection(ID_RT_Collection As Integer, ByRef ListKeyObject As List(Of KeyObject)) As enListKeyObjectByCollection
        'Verifico semaforo occupato
        If lcBusy = True Then
            Return enListKeyObjectByCollection.enBusy
        End If

        Return ACTListKeyObjectByCollection(ID_RT_Collection, ListKeyObject)
    End Function


End Class
