' Reads and updates status and error-history data for devices and key objects, using an in-memory
' device cache (lcCacheBtDevice) and the SQL connector (lcSqlConnector). Each public entry point
' returns a busy result while lcBusy is set and otherwise calls its private ACT counterpart
' synchronously. Every ACT method checks lcLibInit and then lcCacheBTInstallation before doing any
' work, and returns a distinct result for each failed check. Updates change the cached objects
' first and write to the database only when the cache held a match. Exceptions are logged through
' Ins2Log and returned as enGenericError rather than propagated.
Imports System.Data
Imports CalraVia.Core

Partial Public Class ConnectorInterface

#Region "Variables"
    'Local Variable for the SQLConnector class
#End Region

    ''' <summary>
    ''' Looks up a key object in every cached device's KeyObjects by ID_RT_Object and copies its
    ''' KeyOGeneralStatus into the ByRef Status; the database is not consulted.
    ''' </summary>
    Private Function ACTReadKeyOStatus(ByVal ID_RT_KeyObject As Integer, ByRef Status As CyneVex.Error_History.Error_History_StatusEnum) As enResultErrorHistory

        Ins2Log("ReadKeyOStatus", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Ins2Log("ReadKeyOStatus", "Lib not Init")
                Return enResultErrorHistory.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ReadKeyOStatus", "Project not Init")
                Return enResultErrorHistory.enProjectNotinitialise
            End If


            If Not lcCacheBtDevice Is Nothing Then

                ' The query flattens all devices' key objects into one sequence, so the ID is
                ' matched across the whole cache, not within a single device.
                Dim myQueryKeysO = (From Device In lcCacheBtDevice From KeyObject In Device.KeyObjects _
                                  Where KeyObject.ID_RT_Object = ID_RT_KeyObject _
                                  Select KeyObject)


                If myQueryKeysO.Count > 0 Then
                    ' Status is overwritten on each pass, so if the same ID appears under several
                    ' devices the last match in cache order wins.
                    For Each KeyObj As CyneVex.KeyObject In myQueryKeysO
                        Status = KeyObj.KeyOGeneralStatus
                    Next
                    Ins2Log("ReadKeyOStatus", String.Format("For ID_RT_Object:{0} Status:{1}", ID_RT_KeyObject, Status))
                    Return enResultErrorHistory.enNoError
                Else
                    Ins2Log("ReadKeyOStatus", String.Format("For ID_RT_Object:{0} No Data", ID_RT_KeyObject))
                    Return enResultErrorHistory.enNoData
                End If

            Else

                ' A missing cache is reported as enNoData, the same result as an unknown ID, so
                ' callers cannot tell the two apart.
                Ins2Log("ReadKeyOStatus", String.Format("For ID_RT_DEVICE:{0} No Data", ID_RT_KeyObject))
                Return enResultErrorHistory.enNoData

            End If


        Catch ex As Exception
            Ins2Log("ReadKeyOStatus", ex.ToString)
            Return enResultErrorHistory.enGenericError
        End Try

    End Function

    Public Function ReadStatusLog(ByVal ID As Integer, ByVal Type As CyneVex.Error_History.Error_History_TypeEnum, ByRef Msg As String, ByRef TimeStamp As Long) As enResultErrorHistory

        ' per ora non serve che sia asincrona
        If lcBusy Then
            Return enResultErrorHistory.enBusy
        End If
        Return ACTReadStatusLog(ID, Type, Msg, TimeStamp)

    End Function
    ''' <summary>
    ''' Forwards directly to the connector, which fills Msg and TimeStamp through the ByRef
    ''' parameters; the connector's result is returned as enResultErrorHistory.
    ''' </summary>
    Private Function ACTReadStatusLog(ByVal ID As Integer, ByVal Type As CyneVex.Error_History.Error_History_TypeEnum, ByRef Msg As String, ByRef TimeStamp As Long) As enResultErrorHistory

        Ins2Log("ReadStatusLog", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Ins2Log("ReadStatusLog", "Lib not Init")
                Return enResultErrorHistory.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ReadStatusLog", "Project not Init")
                Return enResultErrorHistory.enProjectNotinitialise
            End If

            Dim rResult As SqlConnector.enGetReadStatusLog
            rResult = lcSqlConnector.GetReadStatusLog(ID, Type, Msg, TimeStamp)
            Return rResult
        Catch ex As Exception
            Ins2Log("ReadStatusLog", ex.ToString)
            Return enResultErrorHistory.enGenericError
        End Try

    End Function


    Public Function ListStatusLog(ByRef ListError_History As List(Of CyneVex.Error_History)) As enResultErrorHistory

        ' per ora non serve che sia asincrona
        If lcBusy Then
            Return enResultErrorHistory.enBusy
        End If
        Return ACTListStatusLog(ListError_History)

    End Function
    ''' <summary>
    ''' Loads the error history through the connector into a fresh DataSet and turns each
    ''' RT_ERROR_HISTORY row into an Error_History object in the caller's list.
    ''' </summary>
    Private Function ACTListStatusLog(ByRef ListError_History As List(Of CyneVex.Error_History)) As enResultErrorHistory

        Ins2Log("ListStatusLog", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Ins2Log("ListStatusLog", "Lib not Init")
                Return enResultErrorHistory.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ListStatusLog", "Project not Init")
                Return enResultErrorHistory.enProjectNotinitialise
            End If

            Dim lcDSRTErrH As DataSet
            Dim rResult As SqlConnector.enGetListStatusLog

            lcDSRTErrH = New DataSet
            rResult = lcSqlConnector.GetListStatusLog(lcDSRTErrH)

            ' Any connector result other than enNoError is passed back unchanged and the caller's
            ' list is left untouched.
            Select Case rResult
                Case SqlConnector.enGetListStatusLog.enNoError

                    Dim vDTErrH As System.Data.DataTable
                    vDTErrH = lcDSRTErrH.Tables("RT_ERROR_HISTORY")

                    ' With zero rows the method still returns enNoError but does not assign
                    ' ListError_History, so the caller keeps whatever list (or Nothing) it passed
                    ' in.
                    If vDTErrH.Rows.Count > 0 Then

                        ListError_History = New List(Of CyneVex.Error_History)
                        Dim cerr As CyneVex.Error_History
                        ' Rows are read as Object, so the Item calls are resolved at run time.
                        For Each DRrow As Object In vDTErrH.Rows
                            cerr = New CyneVex.Error_History

                            ' ID_RT_ERROR is read without a DBNull check; the other columns are
                            ' copied only when not null, leaving the defaults of a new
                            ' Error_History otherwise.
                            cerr.ID_RT_ERROR = DRrow.Item("ID_RT_ERROR")
                            If Not IsDBNull(DRrow.Item("ID_RT_OBJECT")) Then cerr.ID_RT_OBJECT = DRrow.Item("ID_RT_OBJECT")
                            If Not IsDBNull(DRrow.Item("ID_RT_DEVICE")) Then cerr.ID_RT_DEVICE = DRrow.Item("ID_RT_DEVICE")
                            If Not IsDBNull(DRrow.Item("DATE_TIME")) Then cerr.Date_Time = DRrow.Item("DATE_TIME")
                            If Not IsDBNull(DRrow.Item("ERROR_MSG")) Then cerr.Error_Msg = DRrow.Item("ERROR_MSG")
                            ListError_History.Add(cerr)

                        Next
                    End If
                    Return rResult

                Case Else
                    Return rResult
            End Select
        Catch ex As Exception
            Ins2Log("ListStatusLog", ex.ToString)
            Return enResultErrorHistory.enGenericError
        End Try

    End Function


    Public Function UpdateStatus(ByVal ID As Integer, ByVal Type As CyneVex.Error_History.Error_History_TypeEnum, ByVal Status As Integer, ByVal MSG As String, ByVal TimeStamp As Long) As enResultErrorHistory

        ' per ora non serve che sia asincrona
        If lcBusy Then
            Return enResultErrorHistory.enBusy
        End If


        ' The public path always passes FromCompare = False, so it updates the general status and
        ' never the compare status.
        Return ACTUpdateStatus(ID, Type, Status, MSG, TimeStamp, False)

    End Function
    ''' <summary>
    ''' Updates the matching cached device or key object first, then persists the change through
    ''' SetUpdateStatus only if the cache contained the ID.
    ''' </summary>
    Private Function ACTUpdateStatus(ByVal ID As Integer, ByVal Type As CyneVex.Error_History.Error_History_TypeEnum, ByVal Status As Integer, ByVal MSG As String, ByVal TimeStamp As Long, ByVal FromCompare As Boolean) As enResultErrorHistory

        Ins2Log("UpdateStatus", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Ins2Log("UpdateStatus", "Lib not Init")
                Return enResultErrorHistory.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("UpdateStatus", "Project not Init")
                Return enResultErrorHistory.enProjectNotinitialise
            End If

            ' Assigning Nothing to an Integer gives 0; the value becomes -1 only when the cache
            ' yields a match, and it acts as the flag that decides whether the database is
            ' written.
            Dim myQuerykIndex As Integer = Nothing
            ' AGGIORNO LO STATO IN CACHE e prendo l'indice della key su cui fare la where dell'update

            Select Case Type
                Case CyneVex.Error_History.Error_History_TypeEnum.Device

                    ' If lcCacheBtDevice is Nothing this query throws, and the Catch turns that
                    ' into enGenericError.
                    Dim myQuery = (From Device As CyneVex.BTDevice In lcCacheBtDevice _
                                    Where Device.ID_RT_Device = ID _
                                    Select Device)


                    If myQuery.Count > 0 Then

                        For Each Device As CyneVex.BTDevice In myQuery

                            Device.Error_Msg = MSG
                            ' For devices FromCompare picks the field: True writes
                            ' DevCompareStatus and False writes DevGeneralStatus; Error_Msg is set
                            ' in both cases.
                            If FromCompare = True Then
                                Device.DevCompareStatus = Status
                            Else
                                Device.DevGeneralStatus = Status
                            End If
                            myQuerykIndex = -1
                        Next
                    End If

                Case CyneVex.Error_History.Error_History_TypeEnum.KeyObject

                    Dim myQueryKeysO = (From Device In lcCacheBtDevice From KeyObject In Device.KeyObjects _
                                    Where KeyObject.ID_RT_Object = ID _
                                    Select KeyObject)


                    If myQueryKeysO.Count > 0 Then

                        For Each Keyobject As CyneVex.KeyObject In myQueryKeysO
                            Keyobject.Error_Msg = MSG
                            ' Key objects have one status field, so FromCompare does not change
                            ' which field is written here; it is still passed on to the connector.
                            Keyobject.KeyOGeneralStatus = Status
                            myQuerykIndex = -1
                        Next
                    End If

                ' Any other type leaves the flag at 0, so nothing is written and enNoData is
                ' returned.
                Case Else

            End Select


            ' Example: updating device ID 5 that is cached sets its fields, sets the flag to -1,
            ' and returns the connector's result; an uncached ID 7 returns enNoData without
            ' touching the database.
            If myQuerykIndex = -1 Then
                Dim rResult As SqlConnector.enSetUpdateStatus
                rResult = lcSqlConnector.SetUpdateStatus(ID, Type, Status, MSG, TimeStamp, FromCompare)
                Return rResult
            End If
            Return enResultErrorHistory.enNoData


        Catch ex As Exception
            Ins2Log("UpdateStatus", ex.ToString)
            Return enResultErrorHistory.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Checks lcBusy like the other entry points, then returns the result of
    ''' ACTEvaluateDeviceVirtToAdvConf, which fills BTDeviceOut from BTDeviceIn.
    ''' </summary>
    Public Function EvaluateDeviceVirtToAdvConf(ByVal BTDeviceIn As CyneVex.BTDevice, ByRef BTDeviceOut As CyneVex.BTDevice) As enEvaluateDeviceVirtToAdvConf
        ' per ora non serve che sia asincrona
        If lcBusy Then
            Return enEvaluateDeviceVirtToAdvConf.enBusy
        End If
        Return ACTEvaluateDeviceVirtToAdvConf(BTDeviceIn, BTDeviceOut)

    End Function


End Class
