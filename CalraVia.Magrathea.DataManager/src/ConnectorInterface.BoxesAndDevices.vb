' Exposes box, aux, device and key-object operations as pairs of methods: a public entry point
' that returns an enBusy code while lcBusy is set, and a private ACT method that does the work.
' The ACT methods read the cached installation in lcCacheBTInstallation and the device cache
' lcCacheBtDevice. Until lcLibInit is set and the installation is loaded, they refuse with
' enLibNotInit or enProjectNotinitialise. Reads hand their data back through ByRef parameters. The
' full device update writes through lcSqlConnector inside a project transaction before it swaps
' the cached object, and the ACT methods with a Try block log exceptions through Ins2Log and
' return enGenericError instead of rethrowing.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports System.Data.SqlClient
Imports CalraVia.Core.Types
Imports CalraVia.Core.Asynch
Imports SQLConnector
Imports System.Collections.Generic

Partial Public Class ConnectorInterface

#Region "Managment BOX catalogo"

    ''' <summary>
    ''' CORE
    ''' Esporta l'elenco dei Box presenti L'installazione nel progetto
    ''' </summary>
    ''' <param name="ProjectGuid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ListBox(ByVal ProjectGuid As Guid, ByRef BTBoxes As List(Of CyneVex.Box)) As enListBox
        ' The busy check is the only work done here. While lcBusy is True the call returns enBusy
        ' and BTBoxes stays exactly as the caller passed it.
        If lcBusy Then
            Return ConnectorInterface.enListBox.enBusy
        End If
        ' NoGuid is left at False, so only an installation whose ID_Project matches ProjectGuid
        ' yields boxes.
        Return ACTListBox(ProjectGuid, BTBoxes)
    End Function

    ''' <summary>
    ''' Actual function CORE
    ''' </summary>
    ''' <param name="ProjectGuid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTListBox(ByVal ProjectGuid As Guid, ByRef BTBoxes As List(Of CyneVex.Box), Optional ByVal NoGuid As Boolean = False) As enListBox

        ' Each guard below returns before BTBoxes is assigned, so on enLibNotInit or
        ' enProjectNotinitialise the caller keeps its own list, which may be Nothing.
        Ins2Log("ListBox", "========= Start procedure =========")
        Try
            'controlla inizializzazione lib
            If Not lcLibInit Then
                Ins2Log("ListBox", "Lib not Init")
                Return ConnectorInterface.enListBox.enLibNotInit
            End If

            'Controlla inizializzazione Project
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ListBox", "Project not Init")
                Return ConnectorInterface.enListBox.enProjectNotinitialise
            End If
            ' A fresh list is assigned on every path past the guards, so a project mismatch or an
            ' installation without boxes gives the caller an empty list, not Nothing, together
            ' with enNodata.
            BTBoxes = New List(Of CyneVex.Box)

            ' The match ignores case because both sides are upper-cased and Guid.ToString prints
            ' lower-case hex; ID_Project "AB12…" matches a Guid printing as "ab12…". NoGuid True
            ' accepts any project, but Or does not short-circuit, so ID_Project is still read and
            ' upper-cased.
            If lcCacheBTInstallation.ID_Project.ToUpper = ProjectGuid.ToString.ToUpper Or NoGuid = True Then

                ' An installation with zero boxes is reported as enNodata rather than as enNoError
                ' with an empty list.
                If lcCacheBTInstallation.GetBTBoxes.Count = 0 Then
                    Return ConnectorInterface.enListBox.enNodata
                End If

                ' Entries are copied one by one into the new list, so adding or removing entries
                ' in the caller's list does not change the collection GetBTBoxes returned.
                For Each item In lcCacheBTInstallation.GetBTBoxes
                    BTBoxes.Add(item)
                Next

                Return ConnectorInterface.enListBox.enNoError
            End If

            ' Reached only when the cached installation belongs to another project and NoGuid is
            ' False.
            Return ConnectorInterface.enListBox.enNodata

        Catch ex As Exception
            Ins2Log("ListBox", ex.ToString)
            Return ConnectorInterface.enListBox.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' CORE
    ''' Funzione che legge un BOX all'interno del progetto
    ''' </summary>
    ''' <param name="ID_RT_BOX"></param>
    ''' <param name="BTBox"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadBox(ByVal ID_RT_BOX As Integer, ByRef BTBox As CyneVex.Box) As enReadBox
        ' Guard only. While lcBusy is True, BTBox is not touched.
        If lcBusy Then
            Return ConnectorInterface.enReadBox.enBusy
        End If

        Return ACTReadBox(ID_RT_BOX, BTBox)
    End Function

    ''' <summary>
    ''' Actual Funcion Core
    ''' </summary>
    ''' <param name="ID_RT_BOX"></param>
    ''' <param name="BTBox"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTReadBox(ByVal ID_RT_BOX As Integer, ByRef BTBox As CyneVex.Box) As enReadBox

        ' The box is looked up only in the cached installation, and nothing is read from the
        ' database here.
        Ins2Log("ReadBox", "========= Start procedure =========")
        Try

            'controlla inizializzazione lib
            If Not lcLibInit Then
                Ins2Log("ReadBox", "Lib not Init")
                Return ConnectorInterface.enReadBox.enLibNotInit
            End If

            'Controlla inizializzazione Project
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ReadBox", "Project not Init")
                Return ConnectorInterface.enReadBox.enProjectNotinitialise
            End If
            'Leggo l'oggetto bus
            Dim lcBTBuss As SafeObservableCollection(Of CyneVex.BTBus) = lcCacheBTInstallation.GetBTBuss()

            'Costruisco la lista in gatti solo del Box
            Dim lcBTBox As IEnumerable(Of CyneVex.Box) = From lcItem As CyneVex.Box In lcCacheBTInstallation.GetBTBoxes
                                                                Where lcItem.ID_RT_BOX = ID_RT_BOX
                                                                Select lcItem

            'verifica che ci sia almeno un box
            If lcBTBox.Count = 0 Then
                Ins2Log("ReadBox", "ID_RT_BOX not found")
                Return ConnectorInterface.enReadBox.enNodata
            End If


            ' The LINQ query is deferred, so both the Count above and this loop run it over
            ' GetBTBoxes. The loop returns on the first match, so when several boxes share
            ' ID_RT_BOX, the first in collection order wins.
            For Each lc_BTBox In lcBTBox
                ' BTBox is assigned the element the query yields, with no CloneObject step as in
                ' ReadDeviceDetail.
                BTBox = lc_BTBox
                Return ConnectorInterface.enReadBox.enNoError
            Next

            ' Reachable only if this second pass over the query yields nothing after Count found a
            ' match.
            Return ConnectorInterface.enReadBox.enNodata

        Catch ex As Exception
            Ins2Log("ReadBox", ex.ToString)
            Return ConnectorInterface.enReadBox.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' CORE
    ''' Funzione che aggiorna le proprità di un Box all'interno di un'impianto
    ''' </summary>
    ''' <param name="ID_RT_BOX"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateBox(ByVal ID_RT_BOX As Integer, ByVal User_Descr As String, ByVal BoxType As Nullable(Of Integer), ByVal ID_RT_ROOM As Nullable(Of Integer)) As enUpdateBox
        If lcBusy Then
            Return ConnectorInterface.enUpdateBox.enBusy
        End If
        ' Only the lcBusy guard sits here. ACTUpdateBox decides how the nullable BoxType and
        ' ID_RT_ROOM are applied.
        Return ACTUpdateBox(ID_RT_BOX, User_Descr, BoxType, ID_RT_ROOM)
    End Function

#End Region

#Region "Managment AUX catalogo"
    ''' <summary>
    ''' CORE
    ''' Funzione che aggiorna le proprità di un Aux all'interno di un'impianto
    ''' </summary>
    ''' <param name="ID_RT_COLLECTION"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UpdateAux(ID_RT_COLLECTION As Integer, User_Descr As String, ID_AUX_SUB_TYPE As Nullable(Of Integer)) As enUpdateAux
        If lcBusy Then
            Return ConnectorInterface.enUpdateAux.enBusy
        End If
        ' Same busy guard. The nullable ID_AUX_SUB_TYPE is passed on unchanged to ACTUpdateAux.
        Return ACTUpdateAux(ID_RT_COLLECTION, User_Descr, ID_AUX_SUB_TYPE)
    End Function


#End Region

#Region "Managment Device catalogo"


    ''' <summary>
    ''' Shortest NewDevice overload, taking only the catalogue ID. ID_RT_Device is passed ByRef
    ''' through every layer, so whatever ACTNewDeviceAction writes to it reaches the caller.
    ''' </summary>
    Public Function NewDevice(ByVal ID_Device As Integer, ByRef ID_RT_Device As Integer) As enRetriveNewDevice
        If lcBusy Then
            Return ConnectorInterface.enRetriveNewDevice.enBusy
        End If
        Return ACTNewDevice(ID_Device, ID_RT_Device)
    End Function

    Private Function ACTNewDevice(ByVal ID_Device As Integer, ByRef ID_RT_Device As Integer) As enRetriveNewDevice
        ' ID_RT_SYSTEM, room and box become Nothing, and AID and User_Descr become empty strings.
        ' Every NewDevice overload fixes the last two arguments at Nothing and False.
        Return ACTNewDeviceAction(ID_Device, Nothing, "", "", Nothing, Nothing, ID_RT_Device, Nothing, False)
    End Function


    ''' <summary>
    ''' CORE
    ''' Funzione che aggiunge un Device DI un impianto-bus-system
    ''' </summary>
    ''' <param name="ID_Device"></param>
    ''' <param name="ID_RT_Device"></param>
    ''' <returns></returns>
    Public Function NewDevice(ByVal ID_Device As Integer, ByVal ID_RT_SYSTEM As Integer?, ByVal AID As String, ByVal User_Descr As String, ByVal ID_RT_Room As Nullable(Of Integer), ByVal ID_RT_Box As Nullable(Of Integer), ByRef ID_RT_Device As Integer) As enRetriveNewDevice
        If lcBusy Then
            Return ConnectorInterface.enRetriveNewDevice.enBusy
        End If
        Return ACTNewDevice(ID_Device, ID_RT_SYSTEM, AID, User_Descr, ID_RT_Room, ID_RT_Box, ID_RT_Device)

    End Function

    Private Function ACTNewDevice(ByVal ID_Device As Integer, ByVal ID_RT_SYSTEM As Integer?, ByVal AID As String, ByVal User_Descr As String, ByVal ID_RT_Room As Nullable(Of Integer), ByVal ID_RT_Box As Nullable(Of Integer), ByRef ID_RT_Device As Integer) As enRetriveNewDevice
        ' Forwards every caller value unchanged and adds the same fixed Nothing and False as the
        ' other overloads.
        Return ACTNewDeviceAction(ID_Device, ID_RT_SYSTEM, AID, User_Descr, ID_RT_Room, ID_RT_Box, ID_RT_Device, Nothing, False)
    End Function

    Public Function NewDevice(ByVal ID_Device As Integer, ByVal ID_RT_SYSTEM As Integer?, ByVal ID_RT_Room As Nullable(Of Integer), ByVal ID_RT_Box As Nullable(Of Integer), ByRef ID_RT_Device As Integer) As enRetriveNewDevice
        If lcBusy Then
            Return ConnectorInterface.enRetriveNewDevice.enBusy
        End If
        Return ACTNewDevice(ID_Device, ID_RT_SYSTEM, ID_RT_Room, ID_RT_Box, ID_RT_Device)
    End Function

    Private Function ACTNewDevice(ByVal ID_Device As Integer, ByVal ID_RT_SYSTEM As Integer?, ByVal ID_RT_Room As Nullable(Of Integer), ByVal ID_RT_Box As Nullable(Of Integer), ByRef ID_RT_Device As Integer) As enRetriveNewDevice
        ' Empty strings fill the AID and User_Descr that this overload does not take, while
        ' system, room and box come from the caller.
        Return ACTNewDeviceAction(ID_Device, ID_RT_SYSTEM, "", "", ID_RT_Room, ID_RT_Box, ID_RT_Device, Nothing, False)
    End Function

    ''' <summary>
    ''' Funzione che Aggiorna un Device
    ''' </summary>
    ''' <param name="ID_RT_Device"></param>
    ''' <param name="User_Descr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDevice(ByVal ID_RT_Device As Integer, ByVal AID As String, ByVal User_Descr As String) As enRetriveUpdateDevice
        If lcBusy Then
            Return ConnectorInterface.enRetriveUpdateDevice.enBusy
        End If
        ' Guard only. The AID and description change is carried out by ACTUpdateDeviceAction.
        Return ACTUpdateDevice(ID_RT_Device, AID, User_Descr)

    End Function

    Private Function ACTUpdateDevice(ByVal ID_RT_Device As Integer, ByVal AID As String, ByVal User_Descr As String) As enRetriveUpdateDevice
        ' The two trailing arguments of ACTUpdateDeviceAction are passed as Nothing.
        Return ACTUpdateDeviceAction(ID_RT_Device, AID, User_Descr, Nothing, Nothing)
    End Function


    ''' <summary>
    ''' CORE
    ''' Funzione che aggiorna le proprita di firmveare e modello
    ''' </summary>
    ''' <param name="ID_RT_Device"></param>
    ''' <param name="Diag_BitMask_A"></param>
    ''' <param name="Diag_BitMask_B"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDevice(ByVal ID_RT_Device As Integer, ByVal Fw_Ver As String, ByVal Hw_Ver As String, ByVal Diag_BitMask_A As String, ByVal Diag_BitMask_B As String, ByVal Password As String) As enRetriveUpdateDevice
        If lcBusy Then
            Return ConnectorInterface.enRetriveUpdateDevice.enBusy
        End If
        Return ACTUpdateDevice(ID_RT_Device, Fw_Ver, Hw_Ver, Diag_BitMask_A, Diag_BitMask_B, Password)
    End Function

    ''' <summary>
    ''' Actual ver of 1905 function Update CORE
    ''' </summary>
    ''' <param name="ID_RT_Device"></param>
    ''' <param name="Fw_Ver"></param>
    ''' <param name="Hw_Ver"></param>
    ''' <param name="Diag_BitMask_A"></param>
    ''' <param name="Diag_BitMask_B"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTUpdateDevice(ByVal ID_RT_Device As Integer, ByVal Fw_Ver As String, ByVal Hw_Ver As String, ByVal Diag_BitMask_A As String, ByVal Diag_BitMask_B As String, ByVal Password As String) As enRetriveUpdateDevice


        ' This overload changes only the in-memory device objects in lcCacheBtDevice. Unlike the
        ' BTDevice overload, it opens no transaction and makes no call on lcSqlConnector.
        Ins2Log("UpdateDevice", "========= Start procedure =========")
        Try
            'controlla inizializzazione lib
            If Not lcLibInit Then
                Ins2Log("UpdateDevice", "Lib not Init")
                Return ConnectorInterface.enRetriveUpdateDevice.enLibNotInit
            End If

            'Controlla inizializzazione Project
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("UpdateDevice", "Project not Init")
                Return ConnectorInterface.enRetriveUpdateDevice.enProjectNotinitialise
            End If

            'recupero il device
            Dim lcBTDevice As IEnumerable(Of CyneVex.BTDevice) = From CachedDevice In lcCacheBtDevice _
                                                Where CachedDevice.ID_RT_Device = ID_RT_Device _
                                                Select CachedDevice


            ' Count and the loop each re-run the query. Every cached device with the given
            ' ID_RT_Device receives all five values, so duplicates in the cache are all updated
            ' alike, with Nothing values written as passed.
            If lcBTDevice.Count > 0 Then

                For Each Item In lcBTDevice
                    Item.Fw_Ver = Fw_Ver
                    Item.Hw_Ver = Hw_Ver
                    Item.diag_BitMask_A = Diag_BitMask_A
                    Item.diag_BitMask_B = Diag_BitMask_B
                    Item.Password = Password

                Next

                Return ConnectorInterface.enRetriveUpdateDevice.enNoError
            End If
            Ins2Log("UpdateDevice", "Data Input Error")
            ' An ID that matches no cached device is reported as enDataInputError, not as
            ' enNodata.
            Return ConnectorInterface.enRetriveUpdateDevice.enDataInputError
        Catch ex As Exception
            Ins2Log("UpdateDevice", ex.ToString)
            Return ConnectorInterface.enRetriveUpdateDevice.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' CORE
    ''' Funzione che aggiorna il ConfigMode di un Device all'interno di un'impianto
    ''' </summary>
    ''' <param name="ID_RT_Device"></param>
    ''' <param name="ConfigMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDevice(ByVal ID_RT_Device As Integer, ByVal ConfigMode As CyneVex.ConfigModeEnum) As enRetriveUpdateDevice
        If lcBusy Then
            Return ConnectorInterface.enRetriveUpdateDevice.enBusy
        End If
        ' The ConfigMode change is delegated to a separate ACTUpdateDevice overload that takes the
        ' enum.
        Return ACTUpdateDevice(ID_RT_Device, ConfigMode)
    End Function


    ''' <summary>
    ''' CORE
    ''' Funzione che aggiorna le proprita di firmveare e modello
    ''' e tutti i parametri definiti in BTDevice
    ''' 1.0.0.32
    ''' </summary>
    ''' <param name="BtDevice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDevice(ByVal BtDevice As CyneVex.BTDevice) As enRetriveUpdateDevice
        If lcBusy Then
            Return ConnectorInterface.enRetriveUpdateDevice.enBusy
        End If

        ' Guard only. ACTUpdateDevice below writes the whole BtDevice to the database and to the
        ' cache.
        Return ACTUpdateDevice(BtDevice)
    End Function

    ''' <summary>
    ''' Actual Function
    ''' Funzione che aggiorna le proprita di firmveare e modello
    ''' e tutti i parametri definiti in BTDevice
    ''' </summary>
    ''' <param name="BtDevice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTUpdateDevice(ByVal BtDevice As CyneVex.BTDevice) As enRetriveUpdateDevice

        ' The incoming BtDevice is matched to the cached device with the same ID_RT_Device. Once
        ' the database accepts it, BtDevice replaces that cached object outright. When
        ' lcNoUpdateDB is set, only the cache swap happens.
        Ins2Log("UpdateDevice", "========= Start procedure =========")
        Try
            ' Is_Interface is read before the guards, so a Nothing BtDevice fails here and the
            ' Catch returns enGenericError.
            Dim lcIsInterface As Boolean = BtDevice.Is_Interface
            'controlla inizializzazione lib
            If Not lcLibInit Then
                Ins2Log("ACTUpdateDevice", "Lib not Init")
                Return ConnectorInterface.enRetriveUpdateDevice.enLibNotInit
            End If
            'Controlla inizializzazione Project
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ACTUpdateDevice", "Project not Init")
                Return ConnectorInterface.enRetriveUpdateDevice.enProjectNotinitialise
            End If
            Dim lcBTDevice As CyneVex.BTDevice = Nothing
            Dim lcBTDevices = From CachedDevice In lcCacheBtDevice
                              Where CInt(CachedDevice.ID_RT_Device) = BtDevice.ID_RT_Device
                               Select CachedDevice

            If lcBTDevices.Count > 0 Then

                ' Only the first cached match is used. It is both the object swapped out of the
                ' cache and the source of the old BT_ID.
                For Each lcItem In lcBTDevices
                    lcBTDevice = lcItem
                    Exit For
                Next
                If Not lcBTDevice Is Nothing Then

                    Dim lcResult As SqlConnector.enResultUpdateDevice

                    Dim lcConfMode As Boolean

                    Dim lcTransaction As Integer


                    'elimino dalla chace il device
                    If Not lcNoUpdateDB Then
                        'avvio la transazione
                        lcTransaction = CInt(lcSqlConnector.BeginTransaction4Project)
                        ' A zero from BeginTransaction4Project means no transaction was opened.
                        ' The code then skips the write and ends in enDataInputError.
                        If lcTransaction <> 0 Then
                            'aggiorno il Device
                            lcResult = lcSqlConnector.UpdateDevice(BtDevice)

                            ' For lcSqlConnector.UpdateDevice a zero result means success, the
                            ' reverse of the transaction calls, where non-zero means success.
                            If lcResult = 0 Then
                                lcConfMode = False

                                'verifica se l'ID_interface è cambiato
                                If lcIsInterface Then
                                    ' Both IDs start at 0, so a conf list without a BT_ID entry
                                    ' counts as BT_ID 0. Going from no entry to a BT_ID of 0 is
                                    ' therefore no change, while dropping a non-zero BT_ID is a
                                    ' change.
                                    Dim lc_BT_ID As Integer = 0
                                    Dim lcOld_BT_ID As Integer = 0

                                    Dim lcConf4Update = From lcItem As CyneVex.BTConf In BtDevice.GetBTConfs()
                                                        Where lcItem.ID_RT_Business_Type = "BT_ID"
                                                        Select lcItem

                                    If lcConf4Update.Count > 0 Then
                                        ' If several confs carry BT_ID, the loop keeps the last
                                        ' value. CInt throws on a non-numeric ConfValue, and the
                                        ' Catch then rolls back the open transaction.
                                        For Each lcItem As CyneVex.BTConf In lcConf4Update
                                            lc_BT_ID = CInt(lcItem.ConfValue())
                                        Next
                                    End If

                                    'riprendo il vecchio BT_ID
                                    Dim lcOldConf4Update = From lcItem As CyneVex.BTConf In lcBTDevice.GetBTConfs()
                                                           Where lcItem.ID_RT_Business_Type = "BT_ID"
                                                           Select lcItem

                                    If lcOldConf4Update.Count > 0 Then
                                        For Each lcItem As CyneVex.BTConf In lcOldConf4Update
                                            lcOld_BT_ID = CInt(lcItem.ConfValue())
                                        Next
                                    End If
                                    ' For example, old BT_ID 3 and new BT_ID 5 set lcConfMode,
                                    ' which after commit resets the output bus. Equal values leave
                                    ' it False, and the key-object interface path runs instead.
                                    If lc_BT_ID <> lcOld_BT_ID Then
                                        lcConfMode = True
                                    End If
                                End If

                                ' A non-zero result from CommitTransaction4Project means the
                                ' commit went through. Only then does the cache take BtDevice,
                                ' and the bus reset, the interface update and the icon alignment run.
                                lcTransaction = (CInt(lcSqlConnector.CommitTransaction4Project))
                                If lcTransaction <> 0 Then
                                    ' The new object goes in at the old object's index, so the
                                    ' cache keeps its order.
                                    Dim lcIndex As Integer = lcCacheBtDevice.IndexOf(lcBTDevice)
                                    lcCacheBtDevice.Remove(lcBTDevice)
                                    lcCacheBtDevice.Insert(lcIndex, BtDevice)
                                    'il device si conferma comunque conf mode
                                    If lcConfMode Then
                                        ' ResetBus receives the output bus still set on BtDevice,
                                        ' and its result overwrites lcTransaction without being
                                        ' checked. Zeroing ID_RT_Bus_Out afterwards changes the
                                        ' cached device too, because BtDevice is the object just
                                        ' inserted into the cache.
                                        lcTransaction = ResetBus(BtDevice.ID_RT_Bus_Out)
                                        BtDevice.ID_RT_Bus_Out = 0
                                    Else

                                        'controllo se gli ID_RT_KEYOBJECT
                                        Dim lc_Check As Integer = 0
                                        ' Only the first key object is consulted. If the device
                                        ' has no key objects, or the first one's ID_RT_Object is 0
                                        ' or less, the interface update is skipped.
                                        If BtDevice.KeyObjects.Count > 0 Then
                                            lc_Check = BtDevice.GetKeyObjects(0).ID_RT_Object
                                        End If

                                        'devo aggiormanre le interfacce 
                                        If lc_Check > 0 Then
                                            ' ACTUpdateInterface gets the key object's ID and the
                                            ' device's output bus. The status it returns does not
                                            ' change this method's result.
                                            Dim lc_Status As enUpdateInterface = ACTUpdateInterface(BtDevice.GetKeyObjects(0).ID_RT_Object, BtDevice.ID_RT_Bus_Out)
                                        End If
                                    End If

                                    'Aggiorna i ID_ICON se non ci sono busy
                                    AlignID_ICON4KO(BtDevice)

                                    ' AlignID_ICON4KO runs on both the bus-reset path and the
                                    ' interface path before success is returned.
                                    Return ConnectorInterface.enRetriveUpdateDevice.enNoError
                                End If
                                ' A failed commit yields enDataInputError, and in that case the
                                ' cache still holds the old device object.
                                Return ConnectorInterface.enRetriveUpdateDevice.enDataInputError
                            End If

                            ' Reached when UpdateDevice returned non-zero. The transaction is
                            ' rolled back, and enDataInputError is returned whatever the rollback
                            ' reports.
                            lcTransaction = CInt(lcSqlConnector.RollbackTransaction4Project)
                            If lcTransaction <> 0 Then
                                Return ConnectorInterface.enRetriveUpdateDevice.enDataInputError
                            End If

                            Return ConnectorInterface.enRetriveUpdateDevice.enDataInputError

                        End If

                    Else
                        'in HMI aggiorno solo la cache
                        Dim lcIndex As Integer = lcCacheBtDevice.IndexOf(lcBTDevice)
                        ' In this branch the object at the same index is replaced without any
                        ' BT_ID comparison, bus reset, interface update or icon alignment.
                        lcCacheBtDevice.Remove(lcBTDevice)
                        lcCacheBtDevice.Insert(lcIndex, BtDevice)
                        Return ConnectorInterface.enRetriveUpdateDevice.enNoError
                    End If


                    ' Reached only when BeginTransaction4Project returned zero.
                    Return ConnectorInterface.enRetriveUpdateDevice.enDataInputError

                End If

                Return ConnectorInterface.enRetriveUpdateDevice.enDataInputError
            End If
            Ins2Log("UpdateDevice", "Data Input Error")
            Return ConnectorInterface.enRetriveUpdateDevice.enDataInputError
        Catch ex As Exception
            Ins2Log("ACTUpdateDevice", ex.ToString)
            ' A rollback is attempted only while lcSqlConnector reports an open transaction, so a
            ' failure before BeginTransaction4Project is just logged.
            If lcSqlConnector.TransactionInAction Then
                lcSqlConnector.RollbackTransaction4Project()
            End If

            Return ConnectorInterface.enRetriveUpdateDevice.enGenericError
        End Try
    End Function


    
#End Region 'OK

#Region "Managament KeyObject"

    ''' <summary>
    ''' Funzione che aggiorna un oggetto OBJ all'interno di un'impianto
    ''' </summary>
    ''' <param name="ID_RT_OBJECT"></param>
    ''' <param name="Enabled"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateKeyObject(ByVal ID_RT_OBJECT As Integer, ByVal Enabled As Boolean) As enUpdateKeyObject
        ' Enabled-only update, guarded by lcBusy before the work is done.
        If lcBusy Then
            Return ConnectorInterface.enUpdateKeyObject.enBusy
        Else
            Return ACTUpdateKeyObject(ID_RT_OBJECT, Enabled)
        End If
    End Function

    Private Function ACTUpdateKeyObject(ByVal ID_RT_OBJECT As Integer, ByVal Enabled As Boolean) As enUpdateKeyObject

        Ins2Log("UpdateGroup", "========= Start procedure =========")
        Try
            ' Enabled is the only real value here. User_Descr and Position go as empty strings and
            ' ID_RT_Room as Nothing.
            Return ACTUpdateKeyObjectAction(ID_RT_OBJECT, Enabled, "", Nothing, "")
        Catch ex As Exception
            Ins2Log("UpdateKeyObject", ex.ToString)
            Return ConnectorInterface.enUpdateKeyObject.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' The lcBusy check for the descriptive key-object update lives here. The public four-argument
    ''' UpdateKeyObject it calls has no busy check of its own, so a direct call to that overload
    ''' does not consult lcBusy.
    ''' </summary>
    Private Function ACTUpdateKeyObject(ByVal ID_RT_OBJECT As Integer, ByVal User_Descr As String, ByVal ID_RT_Room As Nullable(Of Integer), ByVal Position As String) As enUpdateKeyObject
        If lcBusy Then
            Return ConnectorInterface.enUpdateKeyObject.enBusy
        End If
        Return UpdateKeyObject(ID_RT_OBJECT, User_Descr, ID_RT_Room, Position)
    End Function

    Public Function UpdateKeyObject(ByVal ID_RT_OBJECT As Integer, ByVal User_Descr As String, ByVal ID_RT_Room As Nullable(Of Integer), ByVal Position As String) As enUpdateKeyObject

        Ins2Log("UpdateGroup", "========= Start procedure =========")

        Try
            ' Enabled is passed as Nothing. If ACTUpdateKeyObjectAction declares it as a plain
            ' Boolean, VB converts that to False.
            Return ACTUpdateKeyObjectAction(ID_RT_OBJECT, Nothing, User_Descr, ID_RT_Room, Position)

        Catch ex As Exception
            Ins2Log("UpdateKeyObject", ex.ToString)
            Return ConnectorInterface.enUpdateKeyObject.enGenericError
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Funzione che legge il dettaglio di un Device
    ''' </summary>
    ''' <param name="ID_RT_Device"></param>
    ''' <param name="BTDevice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadDeviceDetail(ByVal ID_RT_Device As Integer, ByRef BTDevice As CyneVex.BTDevice) As enReadDeviceDetail
        If lcBusy Then
            Return ConnectorInterface.enReadDeviceDetail.enBusy
        End If
        ' Guard only. While lcBusy is True, BTDevice is not touched.
        Return ACTReadDeviceDetail(ID_RT_Device, BTDevice)
    End Function

    Private Function ACTReadDeviceDetail(ByVal ID_RT_Device As Integer, ByRef BTDevice As CyneVex.BTDevice) As enReadDeviceDetail

        Ins2Log("ReadDeviceDetail", "========= Start procedure =========")
        Try
            'controlla inizializzazione lib
            If Not lcLibInit Then
                Ins2Log("ReadDeviceDetail", "Lib not Init")
                Return ConnectorInterface.enReadDeviceDetail.enLibNotInit
            End If

            'Controlla inizializzazione Project
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ReadDeviceDetail", "Project not Init")
                Return ConnectorInterface.enReadDeviceDetail.enProjectNotinitialise
            End If

            ' The device cache is checked on its own, because a loaded installation does not by
            ' itself show that lcCacheBtDevice exists.
            If lcCacheBtDevice Is Nothing Then
                Ins2Log("ReadDeviceDetail", "Project not Init")
                Return ConnectorInterface.enReadDeviceDetail.enProjectNotinitialise
            End If

            Dim lcBTDevices As IEnumerable(Of CyneVex.BTDevice) = From lcItem As CyneVex.BTDevice In lcCacheBtDevice
                                                                         Where lcItem.ID_RT_Device = ID_RT_Device
                                                                         Select lcItem

            If lcBTDevices.Count > 0 Then
                For Each lcItem In lcBTDevices
                    ' The caller gets what CloneObject returns for the first match, not the cached
                    ' element itself. With no match, BTDevice keeps whatever the caller passed,
                    ' and enNodata is returned.
                    BTDevice = CType(CloneObject(lcItem), CyneVex.BTDevice)
                    Exit For
                Next
            Else
                Ins2Log("ReadDeviceDetail", "No data")
                Return ConnectorInterface.enReadDeviceDetail.enNodata
            End If

            Return ConnectorInterface.enReadDeviceDetail.enNoError

        Catch ex As Exception
            Ins2Log("ReadDeviceDetail", ex.ToString)
            Return ConnectorInterface.enReadDeviceDetail.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restituisce l'elenco dei Device
    ''' </summary>
    ''' <param name="BTDevice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListDevice(ByRef BTDevice As List(Of CyneVex.BTDevice)) As enListDevice
        If lcBusy Then
            Return ConnectorInterface.enListDevice.enBusy
        End If
        ' Guard only. While lcBusy is True, the caller's list is left as passed.
        Return ACTListDevice(BTDevice)
    End Function

    Private Function ACTListDevice(ByRef BTDevice As List(Of CyneVex.BTDevice)) As enListDevice
        ' The unfiltered listing passes empty strings for Code, Brand and Line and Nothing for
        ' every other filter argument. Only the output list carries caller data.
        Return ACTListDeviceAction("", Nothing, Nothing, Nothing, Nothing, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, BTDevice)
    End Function

    Public Function ListDevice(ByVal Code As String, ByRef BTDevice As List(Of CyneVex.BTDevice)) As enListDevice
        If lcBusy Then
            Return ConnectorInterface.enListDevice.enBusy
        End If
        Return ACTListDevice(Code, BTDevice)
    End Function

    Private Function ACTListDevice(ByVal Code As String, ByRef BTDevice As List(Of CyneVex.BTDevice)) As enListDevice
        ' Only Code is supplied. Every other filter gets the same empty or Nothing values as the
        ' unfiltered overload.
        Return ACTListDeviceAction(Code, Nothing, Nothing, Nothing, Nothing, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, BTDevice)
    End Function

    Public Function ListDevice(ByVal Code As String, ByVal id_RT_Bus As Nullable(Of Integer), ByVal id_RT_System As Nullable(Of Integer), ByVal id_RT_Collection As Nullable(Of Integer), ByVal ID_RT_KeyObject As Nullable(Of Integer), ByVal ID_Family As Nullable(Of Integer), ByVal Brand As String, ByVal Line As String, ByVal Configuration_Mode As CyneVex.ConfigModeEnum, ByVal ID_RT_Box As Nullable(Of Integer), ByVal ID_RT_Room As Nullable(Of Integer), ByVal Is_Gateway As Nullable(Of Boolean), ByVal Is_Interface As Nullable(Of Boolean), ByRef BTDevice As List(Of CyneVex.BTDevice)) As enListDevice
        If lcBusy Then
            Return ConnectorInterface.enListDevice.enBusy
        End If
        ' All filters are forwarded to the ACTListDevice overload that takes all fourteen
        ' arguments. The Nullable filters let a caller leave any single criterion as Nothing.
        Return ACTListDevice(Code, id_RT_Bus, id_RT_System, id_RT_Collection, ID_RT_KeyObject, ID_Family, Brand, Line, Configuration_Mode, ID_RT_Box, ID_RT_Room, Is_Gateway, Is_Interface, BTDevice)
    End Function

End Class
