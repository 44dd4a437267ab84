' Lists the buses reached through an interface key object, groups runtime buses into numbered
' logic buses by following interface links, and runs MHZ project import or insert either inline or
' on a background worker. Failures come back as enum codes, and caught exceptions are logged with
' Ins2Log and mapped to enGenericError. The logic-bus mapping is a depth-first walk: the outer
' method builds a pending list of runtime bus IDs, and each recursive step removes its bus, then
' follows RT_AS_BUS_INTERFACE rows whose key object is in the caller's list. The import entry
' points set the shared flags lcBusy, lcIsAsync, lcIsInsertMHZ and lcIsImportMHZinAction before
' ACTImportMHZMain or the worker reads them.
Imports CyneVex
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices.Marshal
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Linq.Expressions
Imports SQLConnector.ConnectorInterface
Imports System.ComponentModel
Imports CalraVia.Core.Asynch
Imports CyneVex.Custom_Messages
Imports SQLConnector.SqlConnector

Partial Public Class ConnectorInterface

#Region " Members "

#End Region

#Region " Const "
#End Region

#Region " List"
    ''' <summary>
    ''' Fills BTBusses with clones of the buses on the output side of the interface that owns key
    ''' object ID_RT_OBJECT. BTBusses is only replaced once an interface bus is found, so on the
    ''' early error codes the caller's list is left as it was.
    ''' </summary>
    Private Function ACTListBusOutByInterface(ID_RT_OBJECT As Integer, ByRef BTBusses As List(Of BTBus)) As enListBusOutByInterface

        Ins2Log("ListBusOutByInterface", "========= Start procedure =========")

        Try
            If Not lcLibInit Then
                Ins2Log("ACTListBusOutByInterface", "Lib not Init")
                Return enListBusOutByInterface.enLibNotInit
            End If


            '----------------------- Controllo se il progetto è stato caricato---------------------------
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ACTListBusOutByInterface", "Project not Init")
                Return enListBusOutByInterface.enProjectNotinitialise
            End If


            ' Pairs every cached device with each of its key objects that carries the requested
            ' runtime ID. Because the query is deferred, both Count and the loop below evaluate it
            ' again.
            Dim Devices = From Devicekey In lcCacheBtDevice
                          From QueryKO In Devicekey.KeyObjects
                          Where QueryKO.ID_RT_OBJECT = ID_RT_OBJECT
                          Select QueryKO, QueryDevice = Devicekey


            If Devices.Count > 0 Then
                For Each dev In Devices
                    Dim DeviceKeyObject As KeyObject = dev.QueryKO
                    Dim ID_RT_Bus As Integer = dev.QueryDevice.ID_RT_Bus
                    Dim ID_RT_Bus_Out As Integer = dev.QueryDevice.ID_RT_Bus_Out

                    ' Only key objects flagged as interfaces are used; the method returns while
                    ' handling the first interface pair whose device bus exists in the
                    ' installation.
                    If (CType(DeviceKeyObject, CatalogueKeyObject).Is_Interface) Then
                        Ins2Log("ListBusOutByInterface", "Found KO interface")

                        Dim Bus = From qBus In lcCacheBTInstallation.GetBTBuss()
                                  Where qBus.ID_RT_Bus = ID_RT_Bus
                                  Select qBus
                        If Bus.Count > 0 Then


                            Dim BusInterface As BTBus = Nothing
                            ' If several installation buses share the device's runtime bus ID, the
                            ' last one in the loop wins.
                            For Each qBus1 In Bus

                                Dim BusID = qBus1.ID_RT_Bus
                                If (BusID = ID_RT_Bus) Then
                                    BusInterface = qBus1
                                End If
                            Next

                            If BusInterface Is Nothing Then
                                Return enListBusOutByInterface.enKeyObjectNotValid
                            Else
                                BTBusses = New List(Of BTBus)
                                Ins2Log("ListBusOutByInterface", String.Format("Found ID_BUS_IN:{0}", CType(BusInterface, CatalogueBTBus).Id_Bus))
                                ' The interface table is matched on the catalogue Id_Bus of the
                                ' input bus, not on its runtime ID.
                                Dim Buses = From row In lcDT_AS_BUS_INTERFACE
                                            Where CType(row.Item("ID_BUS_IN"), Integer) = CType(BusInterface, CatalogueBTBus).Id_Bus
                                            Select row

                                If Buses.Count > 0 Then

                                    For Each BusRow In Buses
                                        Dim ID_BUS_OUT As Integer = CInt(BusRow.Item("ID_BUS_OUT"))
                                        Dim InterfacedBus = From BusIn In lcCacheBTInstallation.GetBTBuss()
                                                            Where BusIn.Id_Bus = ID_BUS_OUT
                                                            Select BusIn
                                        If (InterfacedBus.Count > 0) Then
                                            For Each BusIn In InterfacedBus
                                                ' An output bus whose runtime ID equals the
                                                ' interface's own input bus is skipped, so the
                                                ' interface never lists itself as a destination.
                                                If BusIn.ID_RT_Bus <> ID_RT_Bus Then
                                                    BTBusses.Add(CType(CloneObject(BusIn), BTBus))

                                                End If
                                            Next
                                        End If
                                    Next
                                    ' Interface rows that exist but resolve to no other
                                    ' installation bus still end as enNoBusAvailable.
                                    If BTBusses.Count = 0 Then Return enListBusOutByInterface.enNoBusAvailable

                                    Return enListBusOutByInterface.enNoError
                                End If
                                Return enListBusOutByInterface.enNoBusAvailable
                            End If

                        End If
                    End If
                Next
                ' Reached when the matching pairs contain no interface key object, or none whose
                ' bus is present in the installation.
                Return enListBusOutByInterface.enKeyObjectNotValid
            End If


            Return enListBusOutByInterface.enKeyObjectNotValid
        Catch ex As Exception
            Ins2Log("ACTListBusOutByInterface", ex.ToString)
            ' Any exception also rolls back the connector's project transaction before
            ' enGenericError is returned.
            lcSqlConnector.RollbackTransaction4Project()
            Return enListBusOutByInterface.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Public entry point. It refuses with enBusy while an import or other busy operation holds
    ''' lcBusy, and otherwise runs the mapping inline.
    ''' </summary>
    Public Function MapLogicbusByKeyoInterface(ByVal KeyObject As List(Of Integer), ByRef ListLogicBus As List(Of BTBusLogic)) As enMapLogicbusByKeyoInterface
        If lcBusy Then Return enMapLogicbusByKeyoInterface.enBusy
        Return ACTMapLogicbusByKeyoInterface(KeyObject, ListLogicBus)

    End Function
    ''' <summary>
    ''' Assigns a logic bus number to every runtime bus of the loaded project. Buses joined through
    ''' interface rows whose KEY_OBJECT is in KeyObject share a number, and every other bus gets its
    ''' own. A failure in listing buses or loading the interface table gives enNodata.
    ''' </summary>
    Private Function ACTMapLogicbusByKeyoInterface(ByVal KeyObject As List(Of Integer), ByRef ListLogicBus As List(Of BTBusLogic)) As enMapLogicbusByKeyoInterface
        Ins2Log("MapLogicbusByKeyoInterface", "========= Start procedure =========")
        Try

            If Not lcLibInit Then
                Ins2Log("MapLogicbusByKeyoInterface", "Lib not Init")
                Return enMapLogicbusByKeyoInterface.enLibNotInit
            End If


            '----------------------- Controllo se il progetto è stato caricato---------------------------
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("MapLogicbusByKeyoInterface", "Project not Init")
                Return enMapLogicbusByKeyoInterface.enProjectNotinitialise
            End If

            Dim ListBusRT As List(Of BTBus) = Nothing
            Dim K As Integer
            Dim id As Guid

            ' The project ID of the cached installation is turned into a Guid for ACTListBus.
            id = New Guid(lcCacheBTInstallation.ID_Project)

            If ACTListBus(id, ListBusRT, False) = ConnectorInterface.enListBus.enNoError Then
                ' This ArrayList is the set of buses not yet numbered. The recursive action
                ' removes entries from it, and membership is tested with IndexOf on boxed
                ' Integers.
                Dim ListIDBusRT As New ArrayList
                If ListBusRT.Count > 0 Then
                    For Each Bus In ListBusRT
                        ListIDBusRT.Add(Bus.ID_RT_Bus)
                    Next

                    Dim DSRTBUSINTERFACE As DataSet = Nothing
                    If lcSqlConnector.GetRT_AS_BUS_INTERFACE(DSRTBUSINTERFACE) = enGetRT_AS_BUS_INTERFACE.enNoError Then
                        If DSRTBUSINTERFACE.Tables.Count > 0 Then
                            Dim DTRTBUSINTERFACE As DataTable = Nothing
                            DTRTBUSINTERFACE = DSRTBUSINTERFACE.Tables("RT_AS_BUS_INTERFACE")
                            If Not DTRTBUSINTERFACE Is Nothing Then

                                ' ListLogicBus is recreated here, so results from an earlier call
                                ' are discarded.
                                ListLogicBus = New List(Of BTBusLogic)

                                For Each bus As BTBus In ListBusRT
                                    ' A bus already reached through an interface link during an
                                    ' earlier iteration is no longer pending and is skipped. Each
                                    ' remaining bus starts a new group, because 0 is passed as the
                                    ' logic ID.
                                    K = ListIDBusRT.IndexOf(bus.ID_RT_Bus)
                                    If K >= 0 Then
                                        Dim ActionResult As enMapLogicbusByKeyoInterface = ACTMapLogicbusByKeyoInterfaceAction(KeyObject, DTRTBUSINTERFACE, bus.ID_RT_Bus, ListIDBusRT, ListLogicBus, 0)
                                        If ActionResult <> enMapLogicbusByKeyoInterface.enNoError Then Return ActionResult

                                    End If
                                Next
                                Return enMapLogicbusByKeyoInterface.enNoError
                            End If
                            Return enMapLogicbusByKeyoInterface.enNodata
                        End If
                        Return enMapLogicbusByKeyoInterface.enNodata
                    End If
                    Return enMapLogicbusByKeyoInterface.enNodata
                End If
                Return enMapLogicbusByKeyoInterface.enNodata
            End If
            Return enMapLogicbusByKeyoInterface.enNodata
        Catch ex As Exception
            Ins2Log("MapLogicbusByKeyoInterface", ex.ToString)
            Return enMapLogicbusByKeyoInterface.enGenericError
        End Try
    End Function
    ''' <summary>
    ''' Records ID_RT_BUS under a logic bus ID, then recursively pulls in every still-pending bus
    ''' linked to it in either direction by an interface row whose key object is allowed. Example:
    ''' buses 10,11,12,13, rows (IN 10, OUT 11, KO 5) and (IN 12, OUT 11, KO 7), KeyObject {5}. Bus
    ''' 10 gets 1 and pulls 11 into 1. The row via KO 7 is ignored, so 12 gets 2 and 13 gets 3.
    ''' </summary>
    Private Function ACTMapLogicbusByKeyoInterfaceAction(ByVal KeyObject As List(Of Integer), _
                                                         ByVal DatatableRT_AS_BUS_INTERFACE As System.Data.DataTable, _
                                                         ByVal ID_RT_BUS As Integer, _
                                                         ByRef BusesRef As ArrayList, _
                                                         ByRef ListLogicBus As List(Of BTBusLogic), _
                                                         ByVal Id_Logic_Bus_IN As Integer) As enMapLogicbusByKeyoInterface

        Ins2Log("ACTMapLogicbusByKeyoInterface", "========= Start procedure =========")

        Try

            ' The lcBusy check is repeated on every recursive call, so the flag being set partway
            ' through aborts the walk.
            If lcBusy Then Return enMapLogicbusByKeyoInterface.enBusy

            Dim K As Integer
            Dim busOutRow As BTBusLogic
            Dim idBusOut As Integer
            Dim idBusIn As Integer
            Dim Id_Logic_Bus As Integer
            Dim KeyObjectID As Integer

            ' With 0 passed in, the new ID is one more than the highest existing Id_Logic_Bus
            ' (entries 1,1,2 give 3), or 1 when the list is empty. A nonzero value continues the
            ' caller's group.
            If Id_Logic_Bus_IN = 0 Then
                Dim OrderedListLogicBus = From BusesSort In ListLogicBus.OrderByDescending(Function(i) i.Id_Logic_Bus)
                                          Select BusesSort
                If OrderedListLogicBus.Count > 0 Then
                    For Each BLogic As BTBusLogic In OrderedListLogicBus
                        Id_Logic_Bus = BLogic.Id_Logic_Bus + 1
                        Exit For
                    Next

                Else
                    Id_Logic_Bus = 1
                End If
            Else
                Id_Logic_Bus = Id_Logic_Bus_IN
            End If

            busOutRow = New BTBusLogic

            busOutRow.Id_RT_Bus = ID_RT_BUS
            busOutRow.Id_Logic_Bus = Id_Logic_Bus

            ListLogicBus.Add(busOutRow)

            ' Removing the bus before following links is what stops cycles in the interface graph
            ' from recursing forever.
            K = BusesRef.IndexOf(ID_RT_BUS)
            If K >= 0 Then BusesRef.RemoveAt(K)

            ' First direction: rows where this bus is the input side lead to their output bus.
            Dim InterfacedBus = From BusesInterfaced In DatatableRT_AS_BUS_INTERFACE
                                Where CType(BusesInterfaced.Item("ID_BUS_IN"), Integer) = ID_RT_BUS
                                Select BusesInterfaced
            If InterfacedBus.Count > 0 Then
                For Each row In InterfacedBus
                    ' Val parses the cell to a Double that is then narrowed to Integer.
                    KeyObjectID = Val(row.Item("KEY_OBJECT"))
                    idBusOut = Val(row.Item("ID_BUS_OUT"))
                    idBusIn = Val(row.Item("ID_BUS_IN"))

                    Dim KO = From qKO In KeyObject
                             Where qKO = KeyObjectID
                             Select qKO
                    If KO.Count > 0 Then

                        ' Cerco nel BusesRef se l'ID_RT_BUS è ancora da processare
                        K = BusesRef.IndexOf(idBusOut)
                        If K >= 0 Then
                            Dim Action_E As enMapLogicbusByKeyoInterface
                            ' The nested call reuses the same logic ID and shares BusesRef and
                            ' ListLogicBus, so buses it reaches are numbered and removed for the
                            ' whole walk.
                            Action_E = ACTMapLogicbusByKeyoInterfaceAction(KeyObject, DatatableRT_AS_BUS_INTERFACE, _
                                                                              idBusOut, BusesRef, ListLogicBus, Id_Logic_Bus)
                            If Action_E <> enMapLogicbusByKeyoInterface.enNoError Then
                                ' A nested failure is turned into an exception so the catch below
                                ' logs it and returns enGenericError up the recursion chain.
                                Throw New Exception("Error during interconnected bus")
                            End If
                        End If
                    End If
                Next
            End If


            ' Second direction: rows where this bus is the output side lead back to their input
            ' bus, so links are followed regardless of orientation.
            Dim InterfacedBusOut = From BusesInterfaced In DatatableRT_AS_BUS_INTERFACE
                                   Where CType(BusesInterfaced.Item("ID_BUS_OUT"), Integer) = ID_RT_BUS
                                   Select BusesInterfaced
            If InterfacedBusOut.Count > 0 Then
                For Each row In InterfacedBusOut
                    KeyObjectID = Val(row.Item("KEY_OBJECT"))
                    idBusOut = Val(row.Item("ID_BUS_OUT"))
                    idBusIn = Val(row.Item("ID_BUS_IN"))

                    Dim KO = From qKO In KeyObject
                             Where qKO = KeyObjectID
                             Select qKO
                    If KO.Count > 0 Then

                        ' Cerco nel BusesRef se l'ID_RT_BUS è ancora da processare
                        K = BusesRef.IndexOf(idBusIn)
                        If K >= 0 Then
                            Dim Action_E As enMapLogicbusByKeyoInterface
                            Action_E = ACTMapLogicbusByKeyoInterfaceAction(KeyObject, DatatableRT_AS_BUS_INTERFACE, _
                                                                              idBusIn, BusesRef, ListLogicBus, Id_Logic_Bus)
                            If Action_E <> enMapLogicbusByKeyoInterface.enNoError Then
                                Throw New Exception("Error during interconnected bus")
                            End If
                        End If
                    End If
                Next
            End If

            Return enMapLogicbusByKeyoInterface.enNoError


        Catch ex As Exception
            Ins2Log("ACTMapLogicbusByKeyoInterface", ex.ToString)
            Return enMapLogicbusByKeyoInterface.enGenericError
        End Try
    End Function
#End Region

#Region " Import MHZ "
    ''' <summary>
    ''' Synchronous import. It marks the library busy and non-async, clears lcIsInsertMHZ so the MHZ
    ''' is treated as a fresh import, runs ACTImportMHZMain, and then clears the busy and in-action
    ''' flags.
    ''' </summary>
    Public Function ImportMHZ(ByVal FileMHZin As String, ByRef ProjectGiud As System.Guid) As enImportMHZ

        Try

            Ins2Log("ImportXML", "========= Start procedure =========")
            If lcBusy Then Return enImportMHZ.enBusy
            lcIsAsync = False
            lcBusy = True
            lcIsInsertMHZ = False
            lcIsImportMHZinAction = True
            ' ACTImportMHZMain catches its own exceptions, so the flag reset after it runs on its
            ' failures too. The outer catch here also resets lcNoUpdateDB.
            Dim AE As enImportMHZ = ACTImportMHZMain(FileMHZin, ProjectGiud)
            lcIsImportMHZinAction = False
            lcBusy = False
            Return AE


        Catch ex As Exception
            Ins2Log("ACTImportMHZMain", ex.ToString)
            lcNoUpdateDB = False
            lcBusy = False
            lcIsImportMHZinAction = False
            Return enImportMHZ.enGenericError
        End Try
    End Function
    ''' <summary>
    ''' Validates the inputs, runs ACTImportMHZ, and leaves the library with a usable project. On
    ''' success it adopts the imported project ID. After a failed insert it restores the pre-insert
    ''' project file. After a failed import it creates an empty project.
    ''' </summary>
    Private Function ACTImportMHZMain(ByVal FileMHZin As String, ByRef ProjectGiud As System.Guid) As enImportMHZ

        Ins2Log("ACTImportMHZMain", "========= Start procedure =========")

        Try
            If Not lcLibInit Then
                Ins2Log("ACTImportMHZMain", "Lib not Init")
                Return enImportMHZ.enLibNotInit
            End If

            ImportMHZState(enStepImport.StateInit, lccTotStepImport)
            ' The DTD must sit next to the application executable. The early returns here skip the
            ' Finish progress step and temp cleanup.
            Dim FileDtd As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "XML_exchange_rule.dtd")
            Dim BKManualinsert As String = ""
            Dim CopiaManualinsert As String = ""

            If Not IO.File.Exists(FileDtd) Then
                Return enImportMHZ.enFileDTDnotFound
            End If
            If Not IO.File.Exists(FileMHZin) Then
                Return enImportMHZ.enMHZNotFound
            End If
            ClearFolderTemp()
            Dim IdProject As Guid

            ' ACTImportMHZ fills IdProject and the two paths used for restoring the project after
            ' a failed insert.
            Dim ActinsertXML As enImportMHZ = ACTImportMHZ(FileMHZin, IdProject, BKManualinsert, CopiaManualinsert)
            lcNoUpdateDB = False
            ' The restore path applies only in insert mode, which ImportMHZ always clears. Success
            ' codes, including the warning one, skip it.
            If lcIsInsertMHZ Then
                Select Case ActinsertXML
                    Case ConnectorInterface.enImportMHZ.enNoError
                    Case ConnectorInterface.enImportMHZ.enNoErrorWithWarning
                    Case Else
                        If IO.File.Exists(CopiaManualinsert) Then
                            Dim BKExists As Boolean = IO.File.Exists(BKManualinsert)
                            ' The project connection is closed before the backup file is replaced,
                            ' then the project is reloaded from the restored file.
                            lcSqlConnector.CloseConnectionProject()
                            If BKExists Then
                                IO.File.Delete(BKManualinsert)
                            End If
                            IO.File.Copy(CopiaManualinsert, BKManualinsert)
                            ACTLoadProject(BKManualinsert, ProjectGiud)
                        End If
                End Select
            End If


            ' Temp files are cleared on both success and failure paths that get this far.
            ClearFolderTemp()
            ImportMHZState(enStepImport.Finish, lccTotStepImport)
            Select Case ActinsertXML
                Case ConnectorInterface.enImportMHZ.enNoError, ConnectorInterface.enImportMHZ.enNoErrorWithWarning
                    ' Both the shared lcProjectGuid and the ByRef argument take the imported
                    ' project ID only on these two success codes.
                    lcProjectGuid = IdProject
                    ProjectGiud = IdProject
                    Ins2Log("ACTImportMHZMain", "Procedure Ok")
                    Return ActinsertXML
            End Select
            If lcIsInsertMHZ Then
                ProjectGiud = IdProject
                lcProjectGuid = IdProject
            Else
                ProjectGiud = System.Guid.NewGuid
                ACTNewProject("No name", "3.0", ProjectGiud)
            End If

            Return ActinsertXML
        Catch ex As Exception
            Ins2Log("ACTImportMHZMain", ex.ToString)
            lcNoUpdateDB = False
            Return enImportMHZ.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Starts an import on a new BackgroundWorker and returns at once. enNoError means only that
    ''' the worker was started.
    ''' </summary>
    Public Function ImportMHZAsync(ByVal FileMHZin As String) As enImportMHZAsync

        Ins2Log("ImportMHZAsync", "========= Start procedure =========")
        Try

            If lcBusy Then Return enImportMHZAsync.enBusy
            lcIsAsync = True
            lcBusy = True
            lcIsInsertMHZ = False
            lcIsImportMHZinAction = True
            ' The file path is handed to the worker through this shared field instead of an
            ' argument to RunWorkerAsync.
            lcFileMHZ2Exp = FileMHZin


            ' A new worker replaces any earlier one on each call. lcBusy stays True after this
            ' returns, so calls that check it are refused while it is set.
            backgroundWorkerImport = New BackgroundWorker()
            backgroundWorkerImport.WorkerReportsProgress = True
            backgroundWorkerImport.RunWorkerAsync()
            Return enImportMHZAsync.enNoError


        Catch ex As Exception
            Ins2Log("ImportMHZAsync", ex.ToString)
            lcIsImportMHZinAction = False
            lcBusy = False
            Return enImportMHZAsync.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Same as ImportMHZAsync but in insert mode, which merges into the loaded project. It
    ''' therefore first requires lcCacheBTInstallation, and sets lcIsInsertMHZ so ACTImportMHZMain
    ''' can restore the project file on failure.
    ''' </summary>
    Public Function InsertMHZAsync(ByVal FileMHZin As String) As enInsertMHZAsync

        Ins2Log("InsertMHZAsync", "========= Start procedure =========")


        Try

            If lcBusy Then Return enInsertMHZAsync.enBusy

            '----------------------- Controllo se il progetto è stato caricato---------------------------
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("InsertMHZAsync", "Project not Init")
                Return enInsertMHZAsync.enProjectNotinitialise
            End If
            ' The flags are set only after both guards pass, so a refused call leaves the library
            ' state untouched.
            lcIsAsync = True
            lcBusy = True
            lcIsInsertMHZ = True
            lcIsImportMHZinAction = True
            lcFileMHZ2Exp = FileMHZin


            backgroundWorkerImport = New BackgroundWorker()
            backgroundWorkerImport.WorkerReportsProgress = True
            backgroundWorkerImport.RunWorkerAsync()
            Return enInsertMHZAsync.enNoError

        Catch ex As Exception
            Ins2Log("InsertMHZAsync", ex.ToString)
            lcBusy = False
            lcIsImportMHZinAction = False
            Return enInsertMHZAsync.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Declared WithEvents so that methods with a Handles clause for its events attach to each new
    ''' worker assigned to this field.
    ''' </summary>
    Private WithEvents backgroundWorkerImport As BackgroundWorker


#End Region

End Class
