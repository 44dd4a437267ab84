' Deletes a cached device and its key objects from the project database inside one SQL
' transaction, and offers a busy-guarded entry point for moving a device to a bus. The delete
' first checks that the library and the installation and device caches are initialised. It then
' finds the device in the cache by ID and deletes its key objects and the device row before
' committing. The cache entry is removed and the bus collection refreshed only after a successful
' commit, and a failing step rolls the transaction back and returns an error code.
Imports System.Linq
Imports CyneVex
Imports CalraVia.Magrathea.Debug
Imports SqlConnector
Imports BtLogger
Imports CalraVia.Core.Asynch

Partial Public Class ConnectorInterface

#Region "Variables"


#End Region

#Region "Sub"

#Region "That"


#Region "Core"

#Region "Oginary"
    ''' <summary>
    ''' Reports every outcome as a status code instead of throwing, and exceptions are logged and
    ''' mapped to enGenericError.
    ''' </summary>
    Private Function ACTDeleteDevice(ByVal ID_RT_Device As Integer) As enDeleteDevice
        Ins2Log("DeleteDevice", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Ins2Log("DeleteDevice", "Lib not Init")
                Return enDeleteDevice.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("DeleteDevice", "Project not Init")
                Return enDeleteDevice.enProjectNotinitialise
            End If
            If lcCacheBtDevice Is Nothing Then
                Ins2Log("DeleteDevice", "Project not Init")
                Return enDeleteDevice.enProjectNotinitialise
            End If

            ' The query is deferred, so the Count check and the For Each each enumerate the cache
            ' separately.
            Dim BTDeviceList = (From CachedDevice As BTDevice In lcCacheBtDevice
                                Where CachedDevice.ID_RT_Device = ID_RT_Device
                                Select CachedDevice)
            Dim BusToClear As Integer
            If BTDeviceList.Count > 0 Then
                Dim result As Integer
                result = lcSqlConnector.BeginTransaction4Project()
                If result = False Then
                    Return enDeleteDevice.enDataInputError
                End If
                ' Only the first matching device is handled, because every path inside the loop
                ' returns, so other cached devices with the same ID stay untouched.
                For Each DeviceToDelete As BTDevice In BTDeviceList
                    Dim KeyObjectList As SafeObservableCollection(Of KeyObject) = DeviceToDelete.GetKeyObjects()
                    If DeviceToDelete.ID_RT_Bus_Out > 0 Then
                        result = ResetBus(DeviceToDelete.ID_RT_Bus_Out)
                    End If
                    For Each KeyObjectUniqEl As KeyObject In KeyObjectList
                        Dim delresult1 As SqlConnector.enDeleteKeyObject
                        ' The first key object that fails to delete rolls back the whole
                        ' transaction, so no partial set of key objects is removed.
                        delresult1 = lcSqlConnector.DeleteKeyObject(KeyObjectUniqEl.ID_RT_Object)
                        If Not delresult1 = SqlConnector.enDeleteKeyObject.enNoError Then
                            result = lcSqlConnector.RollbackTransaction4Project()
                            Return enDeleteDevice.enDataInputError
                        End If
                    Next
                    Dim delresult As SqlConnector.enDeleteDevice
                    delresult = lcSqlConnector.DeleteDevice(DeviceToDelete.ID_RT_Device)
                    If Not delresult = SqlConnector.enDeleteDevice.enNoError Then
                        result = lcSqlConnector.RollbackTransaction4Project()
                        Return enDeleteDevice.enDataInputError
                    End If
                    ' If the commit fails while the transaction is still open, it is rolled back
                    ' so the connector is not left mid-transaction.
                    result = lcSqlConnector.CommitTransaction4Project()
                    If result = False Then
                        If lcSqlConnector.TransactionInAction Then result = lcSqlConnector.RollbackTransaction4Project()
                        Return enDeleteDevice.enDataInputError
                    End If
                    ' The bus ID is read before the device leaves the cache, then used to refresh
                    ' that bus's collection.
                    BusToClear = DeviceToDelete.ID_RT_Bus
                    lcCacheBtDevice.Remove(DeviceToDelete)
                    UpdateCollection(BusToClear)
                    ' Returning straight after Remove keeps the deferred query from being
                    ' enumerated again over the changed cache.
                    Return enDeleteDevice.enNoError
                Next
                Return enDeleteDevice.enDataInputError
            Else
                Ins2Log("ReadDeviceDetail", "No data")
                Return enDeleteDevice.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ReadDeviceDetail", ex.ToString)
            ' The rollback is guarded because the exception may arise before a transaction began
            ' or after it ended.
            If lcSqlConnector.TransactionInAction = True Then
                Dim result As Integer
                result = lcSqlConnector.RollbackTransaction4Project()
            End If
            Return enDeleteDevice.enGenericError
        End Try
    End Function

#End Region

#Region "Interface"

    Public Function MoveDeviceToBus(ByVal BTDevice As CyneVex.BTDevice, ByVal ID_RT_SYSTEM As Integer) As enRetriveMoveDeviceToBus
        ' A busy connector refuses the move at once instead of waiting.
        If lcBusy = True Then
            Return enRetriveMoveDeviceToBus.enBusy
        End If
        Return ACTMoveDeviceToBus(BTDevice, ID_RT_SYSTEM)
    End Function

#End Region


#End Region

#End Region

#End Region


End Class
