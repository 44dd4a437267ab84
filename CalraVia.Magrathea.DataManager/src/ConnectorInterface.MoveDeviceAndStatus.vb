' Moves a device from its current bus to the bus that owns a given system, in one database
' transaction, and reads a cached device's general status. The move works on the in-memory
' installation cache of buses, their systems and their collections, and on the cached device list.
' For each key object it finds the source system and collection, finds or creates the matching
' system on the destination bus, and picks a destination collection by type and keys. It then
' checks that collection's capacity through the SQL connector before reassigning the key object.
' After all key objects are placed, the cached device record is updated, the collections of both
' buses are refreshed and the transaction is committed; any exception thrown along the way rolls
' it back. The public read methods return a busy result while lcBusy is set and otherwise hand off
' to their ACT counterparts.
Imports SqlConnector
Imports CalraVia.Physical
Imports CalraVia.Catalogue
Imports CalraVia.BMLEngine
Imports System.Collections.ObjectModel
Imports CalraVia.Xml
Imports CalraVia.BMLEngine.Model
Imports CalraVia.Core.Asynch
Imports CyneVex
Imports CalraVia.Extension
Imports System.Runtime.InteropServices
Imports CalraVia.Common
Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Returns enNoError on success. Before each throw inside the transaction, a specific failure
    ''' code is stored in the function-name variable, so the Catch block can roll back and still
    ''' return that code. An exception the method does not raise itself returns the enGenericError
    ''' default set before the Try.
    ''' </summary>
    Private Function ACTMoveDeviceToBus(ByVal BTDevice As BTDevice, ByVal ID_RT_SYSTEM As Integer) As enRetriveMoveDeviceToBus
        Dim TransactionOpen As Boolean
        ' Runtime ID of the destination system that becomes the device's main system. It stays 0
        ' unless some key object lands in a system whose ID_System equals ModMainSystem, and in
        ' that case 0 is written to the device.
        Dim MainSystem As Integer
        ' ID_System of the first module object flagged as main system; it stays 0 when none is
        ' flagged.
        Dim ModMainSystem As Integer
        ' Id_Bus of the first bus other than the destination bus; it is passed to
        ' GetCollection4KeyObject for every key object.
        Dim MainBus As Integer
        Dim ID_RT_Bus_Old As Integer
        Ins2Log("ACTMoveDeviceToBus", "========= Start procedure =========")
        ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enGenericError
        Try

            ' Runtime ID of the destination bus, which is the first bus found that owns the
            ' requested system.
            Dim Loc_ID_RT_BUS As Integer

            ' These guards run before any state changes, and each one returns its own code
            ' directly.
            If Not lcLibInit Then
                Ins2Log("ACTListDevice", "Lib not Init")
                Return enRetriveMoveDeviceToBus.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing = True Then
                Ins2Log("ACTListDevice", "Project not Init")
                Return enRetriveMoveDeviceToBus.enProjectNotinitialise
            End If

            If lcCacheBtDevice Is Nothing = True Then
                Ins2Log("ACTListDevice", "Project not Init")
                Return enRetriveMoveDeviceToBus.enProjectNotinitialise
            End If

            ' Cross join of buses and their systems. A system ID that appears on several buses
            ' resolves to the first bus enumerated.
            Dim TmpObjectList = From aBus In lcCacheBTInstallation.GetBTBuss() _
                            , System In aBus.GetBTSystems() _
                            Where System.ID_RT_System = ID_RT_SYSTEM _
                            Select aBus

            ' Count runs the query once and the For Each runs it again, keeping only the first
            ' result.
            If TmpObjectList.Count > 0 Then
                For Each aBus In TmpObjectList
                    Loc_ID_RT_BUS = aBus.ID_RT_Bus
                    Exit For
                Next
            Else
                Ins2Log("ACTListDevice", "ID_RT_SYSTEM not valid")
                Return enRetriveMoveDeviceToBus.enSystemNotValid
            End If

            ' A device already on the destination bus is rejected with the same code as an unknown
            ' system, so callers get one result for both cases.
            If BTDevice.ID_RT_Bus = Loc_ID_RT_BUS Then
                Ins2Log("ACTListDevice", "ID_RT_BUS not valid")
                Return enRetriveMoveDeviceToBus.enSystemNotValid
            End If
            ' This holds the bus the device is leaving, so that bus can have its
            ' collections refreshed after the move.
            ID_RT_Bus_Old = BTDevice.ID_RT_Bus

            ' The cast requires the device to be a CatalogueBTDevice. Any other type raises
            ' InvalidCastException, which the Catch turns into enGenericError with no transaction
            ' open.
            For Each aModObj In CType(BTDevice, CatalogueBTDevice).GetModObjs
                If aModObj.MainSystem Then
                    ModMainSystem = aModObj.System
                    Exit For
                End If
            Next

            ' Only the first bus other than the destination is used, because the loop below ends
            ' with Exit For, so the transaction and the key-object work run at most once. With a
            ' single bus in the installation, the method returns enSystemNotValid without opening
            ' a transaction.
            Dim TmpListBus = From aBus In lcCacheBTInstallation.GetBTBuss() _
                             Where aBus.ID_RT_Bus <> Loc_ID_RT_BUS _
                             Select aBus

            If TmpListBus.Count > 0 Then
                For Each aBus In TmpListBus
                    MainBus = CType(aBus, CatalogueBTBus).Id_Bus
                    ' TransactionOpen records that a transaction is open, so the Catch block rolls
                    ' back only when one was actually started.
                    If lcSqlConnector.BeginTransaction4Project Then
                        TransactionOpen = True
                    Else
                        ' No transaction exists yet, so returning directly needs no rollback.
                        Return enRetriveMoveDeviceToBus.enTransactionError
                    End If

                    ' Each key object is placed on its own, and any failure throws and aborts the
                    ' whole move.
                    For Each KO In BTDevice.KeyObjects
                        Dim ID_RT_SYSTEM_DST As Integer
                        Dim ID_SYSTEM_DST As Integer

                        ' Finds the key object's current system anywhere in the installation. Only
                        ' its ID_System is used, to find the counterpart on the destination bus.
                        Dim TmpSId = From SrchBus In lcCacheBTInstallation.GetBTBuss() _
                                     , SrchSystem In SrchBus.GetBTSystems() _
                                     Where SrchSystem.ID_RT_System = KO.ID_RT_System _
                                     Select SrchSystem

                        If TmpSId.Count > 0 Then
                            Ins2Log("ACTMoveDeviceToBus", "Found source ID_RT_SYSTEM")

                            ' Only the first matching source system is processed; the Exit For at
                            ' the end of this loop body ensures that.
                            For Each aSystem In TmpSId

                                ' The search for a system with the same ID_System is limited to the
                                ' destination bus, and the first match supplies ID_RT_SYSTEM_DST. A
                                ' new system is created on the destination bus only when it has none.
                                Dim TmpId = From SrchBus In lcCacheBTInstallation.GetBTBuss() _
                                            , BTS In SrchBus.GetBTSystems() _
                                            Where SrchBus.ID_RT_Bus = Loc_ID_RT_BUS _
                                            And CType(BTS, CatalogueBTSystem).ID_System = CType(aSystem, CatalogueBTSystem).ID_System _
                                            Select BTS

                                ' ID_SYSTEM_DST ends up equal to the source system's ID_System
                                ' whether the destination system is found or created.
                                If TmpId.Count > 0 Then

                                    For Each Is1 In TmpId
                                        ID_RT_SYSTEM_DST = CType(Is1, BTSystem).ID_RT_System
                                        ID_SYSTEM_DST = CType(aSystem, CatalogueBTSystem).ID_System
                                        Exit For
                                    Next

                                    Ins2Log("ACTMoveDeviceToBus", String.Format("System destination already exist ID_RT_SYSTEM:{0}", ID_RT_SYSTEM_DST))
                                Else
                                    Ins2Log("ACTMoveDeviceToBus", String.Format("System destination not exist create it"))
                                    ' On failure the code is stored before throwing, so the Catch
                                    ' block rolls back and returns enNewSystemNotCreate.
                                    If ACTSetNewSystem(Loc_ID_RT_BUS, CType(aSystem, CatalogueBTSystem).ID_System, "", ID_RT_SYSTEM_DST) = False Then
                                        ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enNewSystemNotCreate
                                        Throw New Exception(String.Format("Impossible create new system with ID_SYSTEM:{0}", CType(aSystem, CatalogueBTSystem).ID_System))
                                    End If

                                    ID_SYSTEM_DST = CType(aSystem, CatalogueBTSystem).ID_System
                                    Ins2Log("ACTMoveDeviceToBus", String.Format("System destination created ID_RT_SYSTEM:{0}", ID_RT_SYSTEM_DST))
                                End If

                                Ins2Log("ACTMoveDeviceToBus", String.Format("Found source collection"))
                                ' Looks up the key object's current collection across the whole
                                ' installation by its runtime ID. Its type and two keys identify
                                ' the equivalent collection in the destination system.
                                Dim TmpCol = From SrchBus In lcCacheBTInstallation.GetBTBuss() _
                                             , SrchSystem In SrchBus.GetBTSystems() _
                                             , SrchCollection In SrchSystem.GetBTCollections() _
                                             Where SrchCollection.ID_RT_Collection = KO.ID_RT_Collection _
                                             Select SrchCollection


                                If TmpCol.Count > 0 Then
                                    ' Null fields of the source collection become empty strings.
                                    ' VB string equality treats Nothing and an empty string as
                                    ' equal, so in the destination query a null field still
                                    ' matches a null field.
                                    Dim Out_key_conf_collection As String = ""
                                    Dim Out_key_value_collection As String = ""
                                    Dim Out_Collection_type As String = ""
                                    ' Only the first source collection is used, because the Exit
                                    ' For after the destination search ends this loop.
                                    For Each aCollection In TmpCol
                                        If aCollection.key_conf_collection Is Nothing = False Then
                                            Out_key_conf_collection = aCollection.key_conf_collection
                                        End If
                                        If aCollection.key_value_collection Is Nothing = False Then
                                            Out_key_value_collection = aCollection.key_value_collection
                                        End If
                                        If aCollection.Collection_type Is Nothing = False Then
                                            Out_Collection_type = aCollection.Collection_type
                                        End If

                                        Ins2Log("ACTMoveDeviceToBus", String.Format("Found destination collection with key_conf_collection:{0} key_value_collection:{1} Collection_type:{2}", Out_key_conf_collection, Out_key_value_collection, Out_Collection_type))
                                        ' Any collection of the destination system with the same
                                        ' type, conf key and value key qualifies, but only the first
                                        ' one is tried. If the database check rejects it, the whole
                                        ' move is aborted rather than trying the next.
                                        Dim TmpCollDest = From SrchBus In lcCacheBTInstallation.GetBTBuss() _
                                                     , SrchSystem In SrchBus.GetBTSystems() _
                                                     , SrchCollection In SrchSystem.GetBTCollections() _
                                                     Where SrchSystem.ID_RT_System = ID_RT_SYSTEM_DST _
                                                     And SrchCollection.Collection_type = Out_Collection_type _
                                                     And SrchCollection.key_conf_collection = Out_key_conf_collection _
                                                     And SrchCollection.key_value_collection = Out_key_value_collection _
                                                     Select SrchCollection

                                        ' When no destination collection matches, the move fails
                                        ' with enDestinationSystemNotValid; collections are never
                                        ' created here, unlike systems.
                                        If TmpCollDest.Count > 0 Then
                                            Dim OutId_RT_Collection As String
                                            For Each aDestCollection In TmpCollDest


                                                ' Kept as a string and converted back with CInt when
                                                ' it is assigned to the key object.
                                                OutId_RT_Collection = CStr(aDestCollection.ID_RT_Collection)
                                                Ins2Log("ACTMoveDeviceToBus", String.Format("Destination collection found ID_RT_Collection:{0}", OutId_RT_Collection))

                                                ' A fresh DataSet for each candidate is filled by
                                                ' GetCollection4KeyObject, and its COLLECTION table
                                                ' is read below.
                                                Dim OutTab As New DataSet
                                                Ins2Log("ACTMoveDeviceToBus", String.Format("Find collection for KO"))
                                                ' Asks the database for the collections available to
                                                ' this key object on MainBus for the destination
                                                ' ID_System. The key object's Name must be a numeric
                                                ' string; otherwise CInt throws and the move ends
                                                ' with enGenericError.
                                                Dim Ris = lcSqlConnector.GetCollection4KeyObject(CInt(CType(KO, ABaseKeyObject).Name), MainBus, ID_SYSTEM_DST, OutTab)
                                                If Ris = True Then
                                                    Dim FindCollection As Boolean
                                                    Dim Out_max_qta As Integer
                                                    Dim collection_conta_ris As Integer
                                                    Dim NumRowsErr As Integer
                                                    ' A missing COLLECTION table and an empty one both
                                                    ' make the move fail with
                                                    ' enDestinationSystemNotValid.
                                                    If OutTab.Tables("COLLECTION") Is Nothing = False Then
                                                        FindCollection = True
                                                        If OutTab.Tables("COLLECTION").Rows.Count > 0 Then

                                                            ' Rows are scanned in order until one matches on all
                                                            ' three XML keys. The scan stops at the first such
                                                            ' row, whatever the outcome of its capacity check.
                                                            For Each aRow In OutTab.Tables("COLLECTION").Rows

                                                                Dim ColRow = CType(aRow, DataRow)



                                                                Dim Loc_key_estesa As String
                                                                Dim Loc_key_conf As String
                                                                Dim Loc_key_value As String

                                                                Loc_key_estesa = ""
                                                                Loc_key_conf = ""
                                                                Loc_key_value = ""
                                                                ' Reset for each row; -1 means no limit.
                                                                Out_max_qta = -1

                                                                ' DBNull values become empty strings so they compare
                                                                ' equal to an empty type or key taken from the
                                                                ' source collection.
                                                                If IsDBNull(ColRow("xml_key_collection")) = True Then
                                                                    Loc_key_estesa = ""
                                                                Else
                                                                    Loc_key_estesa = CStr(ColRow("xml_key_collection"))
                                                                End If
                                                                If IsDBNull(ColRow("xml_key_conf")) = True Then
                                                                    Loc_key_conf = ""
                                                                Else
                                                                    Loc_key_conf = CStr(ColRow("xml_key_conf"))
                                                                End If
                                                                If IsDBNull(ColRow("xml_key_value")) = True Then
                                                                    Loc_key_value = ""
                                                                Else
                                                                    Loc_key_value = CStr(ColRow("xml_key_value"))
                                                                End If



                                                                ' A QTA_MAX of N, in any case, means unlimited and
                                                                ' leaves -1. Any other value must convert to an
                                                                ' integer or CInt throws; for example, QTA_MAX 5
                                                                ' gives Out_max_qta 5.
                                                                If ColRow("QTA_MAX").ToString.ToUpper = "N" Then
                                                                Else
                                                                    Out_max_qta = CInt(ColRow("QTA_MAX"))
                                                                End If

                                                                ' The row must match the source collection's type,
                                                                ' conf key and value key exactly; rows that differ
                                                                ' in any of the three are skipped.
                                                                If Loc_key_estesa = Out_Collection_type And Loc_key_conf = Out_key_conf_collection And Loc_key_value = Out_key_value_collection Then
                                                                    Ins2Log("ACTMoveDeviceToBus", String.Format("Collection found"))
                                                                    ' collezione trovata
                                                                    If Out_max_qta >= 0 Then
                                                                        ' Counts the key objects already in the matching
                                                                        ' collection of ID_RT_SYSTEM_DST into
                                                                        ' collection_conta_ris. NumRowsErr is filled but not
                                                                        ' examined.
                                                                        Ris = lcSqlConnector.GetNumerKeyObject4Collection(CInt(CType(KO, ABaseKeyObject).Name), ID_RT_SYSTEM_DST, Loc_key_estesa, Loc_key_conf, Loc_key_value, NumRowsErr, collection_conta_ris)
                                                                        If Ris = False Then
                                                                            ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enDataInputError
                                                                            Throw New Exception("Impossible count key objects of the destination collection")
                                                                        Else
                                                                            ' There is room only when the limit is strictly
                                                                            ' greater than the current count. A limit of 5 with
                                                                            ' 4 occupied accepts the key object; 5 with 5 falls
                                                                            ' through and marks the collection unusable.
                                                                            If Out_max_qta > collection_conta_ris Then
                                                                                'la collezione va bene perchè ci sono posti liberi 
                                                                                Exit For
                                                                            End If
                                                                        End If
                                                                        ' Reached only when a limited collection is full.
                                                                        ' The Exit For that follows leaves the scan with
                                                                        ' FindCollection false, which leads to the throw
                                                                        ' below.
                                                                        FindCollection = False
                                                                    End If
                                                                    Ins2Log("ACTMoveDeviceToBus", String.Format("Collection valid for KO"))
                                                                    Exit For
                                                                Else
                                                                    'collezione non trovata
                                                                End If
                                                            Next
                                                        Else
                                                            Ins2Log("ACTMoveDeviceToBus", String.Format("No collection found "))
                                                            FindCollection = False
                                                        End If
                                                    Else
                                                        Ins2Log("ACTMoveDeviceToBus", String.Format("No collection found "))
                                                        FindCollection = False
                                                    End If
                                                    ' True here means the COLLECTION table existed and
                                                    ' the scan did not reject a full matching
                                                    ' collection.
                                                    If FindCollection = True Then

                                                        Ins2Log("ACTMoveDeviceToBus", String.Format("System and collection valid"))
                                                        'la collezione è valida quindi esce dai cicli

                                                        KO.ID_RT_Collection = CInt(OutId_RT_Collection)
                                                        ' The cached key object changes in memory at once;
                                                        ' the device record itself is updated only after
                                                        ' every key object has been placed.
                                                        KO.ID_RT_System = ID_RT_SYSTEM_DST

                                                        ' The first key object placed in a system whose
                                                        ' ID_System equals the module's main system fixes
                                                        ' MainSystem, and later matches do not override it.
                                                        If MainSystem = 0 Then

                                                            If ModMainSystem = ID_SYSTEM_DST Then
                                                                MainSystem = ID_RT_SYSTEM_DST
                                                            End If
                                                        End If
                                                        ' Ends the destination-collection loop after the
                                                        ' first candidate. The Exit For that follows it ends
                                                        ' the source-collection loop, so each key object is
                                                        ' placed once.
                                                        Exit For
                                                    Else
                                                        ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enDestinationSystemNotValid
                                                        Throw New Exception(String.Format("No collection compatible found for KO"))
                                                    End If
                                                Else
                                                    ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enDestinationSystemNotValid
                                                    Throw New Exception(String.Format("Impossible found destination collection for KO"))
                                                End If

                                            Next

                                        Else
                                            ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enDestinationSystemNotValid
                                            Throw New Exception(String.Format("Impossible found destination collection"))
                                        End If
                                        Exit For
                                    Next

                                Else
                                    ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enDestinationSystemNotValid
                                    Throw New Exception(String.Format("Impossible found source collection with ID_RT_Collection:{0}", KO.ID_RT_Collection))
                                End If
                                Exit For
                            Next
                        Else
                            ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enSourceSystemNotFound
                            Throw New Exception("Source ID_RT_System not found")
                        End If
                    Next

                    Ins2Log("ACTMoveDeviceToBus", String.Format("Update BTDevice"))

                    ' BTDevice.ID_RT_Bus still holds the old bus here, so this finds the cached
                    ' record of the device on its source bus by serial number.
                    Dim SearchDevice = From Device In lcCacheBtDevice _
                        Where Device.ID_RT_Bus = BTDevice.ID_RT_Bus And Device.Serial = BTDevice.Serial
                        Select Device

                    If SearchDevice.Count > 0 Then
                        ' Both the cached record and the passed object receive the new bus and
                        ' MainSystem, so the caller's instance reflects the move even when it is
                        ' not the cached one.
                        For Each Devices As BTDevice In SearchDevice
                            Devices.ID_RT_Bus = Loc_ID_RT_BUS
                            Devices.ID_RT_System = MainSystem
                            BTDevice.ID_RT_Bus = Loc_ID_RT_BUS
                            BTDevice.ID_RT_System = MainSystem
                            'update ok
                            Dim ForIndex As Integer = 0
                            ' Key objects are paired by position: the i-th cached key object takes
                            ' the collection and system of the i-th key object of BTDevice. This
                            ' relies on both lists having the same order.
                            For Each DevKeyObject In Devices.KeyObjects

                                With CType(BTDevice.KeyObjects.Item(ForIndex), KeyObject)
                                    DevKeyObject.ID_RT_Collection = .ID_RT_Collection
                                    DevKeyObject.ID_RT_System = .ID_RT_System
                                End With

                                ForIndex = ForIndex + 1
                            Next
                        Next
                    End If

                    Ins2Log("ACTMoveDeviceToBus", String.Format("Update Collection"))
                    UpdateCollection(ID_RT_Bus_Old)
                    UpdateCollection(Loc_ID_RT_BUS)

                    ' A failed commit is reported as enDataInputError and rolled back through the
                    ' Catch block, since TransactionOpen is already set.
                    If lcSqlConnector.CommitTransaction4Project() = False Then
                        ACTMoveDeviceToBus = enRetriveMoveDeviceToBus.enDataInputError
                        Throw New Exception("Impossible commit the move")
                    End If

                    Exit For
                Next
            Else
                ' Reached when the destination bus is the only bus; no transaction was opened.
                Return enRetriveMoveDeviceToBus.enSystemNotValid
            End If

            Return enRetriveMoveDeviceToBus.enNoError

        Catch ex As Exception

            ' The Catch block handles every failure after the transaction starts, as well as
            ' failed casts and conversions before it.
            Ins2Log("ACTMoveDeviceToBus", ex.ToString)
            If TransactionOpen Then
                lcSqlConnector.RollbackTransaction4Project()
            End If
            ' Returns the code set before the throw, or enGenericError when the exception was not
            ' raised by this method.
            Return ACTMoveDeviceToBus
        End Try

    End Function


    ''' <summary>
    ''' Public entry point. It returns enBusy without touching Status while lcBusy is set, and
    ''' otherwise hands off to ACTReadDeviceStatus.
    ''' </summary>
    Public Function ReadDeviceStatus(ByVal ID_RT_DEVICE As Integer, _
                                   ByRef Status As CyneVex.Error_History.Error_History_StatusEnum) As enResultErrorHistory

        If lcBusy Then
            Return enResultErrorHistory.enBusy
        End If

        Return ACTReadDeviceStatus(ID_RT_DEVICE, Status)
    End Function


    ''' <summary>
    ''' Status is written only on the enNoError path; on enNoData, on errors and on early returns it
    ''' keeps the caller's value.
    ''' </summary>
    Private Function ACTReadDeviceStatus(ByVal ID_RT_DEVICE As Integer, _
                                ByRef Status As Error_History.Error_History_StatusEnum) As enResultErrorHistory

        Ins2Log("ReadDeviceStatus", "========= Start procedure =========")
        Try

            If lcLibInit = False Then
                Ins2Log("ReadDeviceStatus", "Lib not Init")
                Return enResultErrorHistory.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing = True Then
                Ins2Log("ReadDeviceStatus", "Project not Init")
                Return enResultErrorHistory.enProjectNotinitialise
            End If

            ' A missing device cache is reported as enNoData rather than as an uninitialised
            ' project.
            If lcCacheBtDevice Is Nothing = False Then
                Dim TmpObjectList = From aLista In lcCacheBtDevice.AsEnumerable() _
                                 Where aLista.ID_RT_Device = ID_RT_DEVICE _
                                 Select aLista

                If TmpObjectList.Count > 0 Then
                    ' If several cached devices share the ID, the status of the last one
                    ' enumerated is returned.
                    For Each Devices As BTDevice In TmpObjectList
                        Status = Devices.DevGeneralStatus
                    Next
                    Ins2Log("ReadDeviceStatus", String.Format("For ID_RT_DEVICE:{0} Status:{1}", ID_RT_DEVICE, Status))
                    Return enResultErrorHistory.enNoError
                Else
                    Ins2Log("ReadDeviceStatus", String.Format("For ID_RT_DEVICE:{0} No Data", ID_RT_DEVICE))
                    Return enResultErrorHistory.enNoData
                End If
            Else
                Ins2Log("ReadDeviceStatus", String.Format("For ID_RT_DEVICE:{0} No Data", ID_RT_DEVICE))
                Return enResultErrorHistory.enNoData
            End If

        Catch ex As Exception
            Ins2Log("ReadDeviceStatus", ex.ToString)
            Return enResultErrorHistory.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Same busy check as ReadDeviceStatus, handing off to ACTReadKeyOStatus with the key object
    ''' ID.
    ''' </summary>
    Public Function ReadKeyOStatus(ByVal ID_RT_KeyObject As Integer, _
                                   ByRef Status As CyneVex.Error_History.Error_History_StatusEnum) As enResultErrorHistory

        If lcBusy Then
            Return enResultErrorHistory.enBusy
        End If

        Return ACTReadKeyOStatus(ID_RT_KeyObject, Status)
    End Function


End Class
