' Runs MHZ import and export either synchronously or on a BackgroundWorker, turns each outcome
' into a Boolean plus a dictionary of detail values, and raises the class's ProgressMHZState and
' AsyncResult events. The shared flags lcBusy, lcIsAsync and the in-action flags tie the calls
' together: a public entry point sets them, the worker or the synchronous path reads lcIsAsync to
' choose how progress is reported, and the completion handler clears them. Logging, object cloning
' and the loading of static room and box data from the project database also sit here.
Imports System.IO
Imports System.Data
Imports CalraVia.Common
Imports System.ComponentModel
Imports System.Threading
Imports CalraVia.Magrathea.MHZSerializer
Imports BttBD
Imports BttBD.Database
Imports CyneVex

Partial Public Class ConnectorInterface

    'Static Data

    'Variabili globali

    Private WithEvents backgroundWorkerExport As BackgroundWorker

#Region "Property"

#End Region

#Region "Eventi"




#End Region

#Region "Import"
    ''' <summary>
    ''' Turns a step into a percentage with floating division, then CInt rounds to the nearest
    ''' integer: a step valued 2 out of 3 gives 66.67, which becomes 67. When lcIsAsync is set, the
    ''' value goes through the worker's ReportProgress so that ProgressChanged raises the event;
    ''' otherwise the event is raised directly. Any failure, such as lcWorkerImport not being set,
    ''' is swallowed so that progress never stops the import.
    ''' </summary>
    Private Sub ImportMHZState(ProgressStep As enStepImport, TotStepImport As Integer)
        Try
            If lcIsAsync Then
                lcWorkerImport.ReportProgress(CInt(ProgressStep / TotStepImport * 100))
            Else
                RaiseEvent ProgressMHZState(CInt(ProgressStep / TotStepImport * 100))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub backgroundWorkerImport_DoWork(sender As Object, e As DoWorkEventArgs) Handles backgroundWorkerImport.DoWork
        Dim CurrentThread As Thread
        Dim bResult As Boolean
        Dim ProjectGuid As Guid = Guid.NewGuid()
        CurrentThread = Nothing

        Try
            ' Stores the running worker so that ImportMHZState can call ReportProgress on it while
            ' the import runs.
            lcWorkerImport = CType(sender, BackgroundWorker)
            CurrentThread = Thread.CurrentThread
            Ins2Log("ImportThread", String.Format("Start Thread {0}", CurrentThread.ManagedThreadId))
            SyncLock CurrentThread
                ' The Guid made above is handed to the import, and in import mode it is returned
                ' to subscribers under the key "ProjectGiud".
                Dim ResultImport As enImportMHZ = ACTImportMHZMain(lcFileMHZ2Exp, ProjectGuid)
                Dim dict As New Dictionary(Of String, Object)
                ' Both modes treat enNoError and enNoErrorWithWarning as success. They differ only
                ' in the detail key that holds the enum ("ResultInsertMHZ" or "ResultImportMHZ")
                ' and in whether the project Guid is added.
                If lcIsInsertMHZ Then
                    Select Case ResultImport
                        Case enImportMHZ.enNoError, enImportMHZ.enNoErrorWithWarning
                            bResult = True
                        Case Else
                            bResult = False
                    End Select
                    dict.Add("Result", bResult)
                    dict.Add("ResultInsertMHZ", ResultImport)
                Else
                    Select Case ResultImport
                        Case enImportMHZ.enNoError, enImportMHZ.enNoErrorWithWarning
                            bResult = True
                        Case Else
                            bResult = False
                    End Select
                    dict.Add("Result", bResult)
                    dict.Add("ResultImportMHZ", ResultImport)
                    dict.Add("ProjectGiud", ProjectGuid)
                End If
                ' The dictionary always carries the "Result" key, which RunWorkerCompleted reads
                ' and then removes.
                e.Result = dict
            End SyncLock
        Catch ex As Exception
            Ins2Log("ImportThread", ex.ToString)
            bResult = False
            ' On an exception the dictionary holds only "Result" = False, so subscribers receive
            ' no detail keys.
            Dim dictErr As New Dictionary(Of String, Object)
            dictErr.Add("Result", bResult)
            e.Result = dictErr
        End Try

        Ins2Log("ImportThread", String.Format("End Thread {0}", CurrentThread.ManagedThreadId))
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this event on the thread that started the worker when that thread
    ''' has a synchronization context, so subscribers to ProgressMHZState are called there rather
    ''' than on the worker thread.
    ''' </summary>
    Private Sub backgroundWorkerImport_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles backgroundWorkerImport.ProgressChanged
        Try
            RaiseEvent ProgressMHZState(e.ProgressPercentage)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub backgroundWorkerImport_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles backgroundWorkerImport.RunWorkerCompleted
        Dim bResult As Boolean
        Dim dict As Dictionary(Of String, Object)
        Try
            dict = New Dictionary(Of String, Object)
            ' The busy flags are cleared before the result is read, so a new operation can start
            ' even if reading the result fails below.
            lcBusy = False
            lcIsImportMHZinAction = False
            dict = CType(e.Result, Dictionary(Of String, Object))
            ' Takes the success flag out of the dictionary so that subscribers get it as a
            ' separate argument and the dictionary holds only detail values. If anything here
            ' throws, the exception is swallowed and AsyncResult is not raised.
            bResult = CBool(dict("Result"))
            dict.Remove("Result")
            ' lcIsInsertMHZ decides which action is reported, and it must match the mode that
            ' DoWork used to fill the dictionary.
            If lcIsInsertMHZ Then
                RaiseEvent AsyncResult(enAsyncResultAction.InsertMHZ, bResult, dict)
            Else
                RaiseEvent AsyncResult(enAsyncResultAction.ImportMHZ, bResult, dict)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Export"
    ''' <summary>
    ''' Runs the export on the calling thread. It returns enBusy at once if any operation is in
    ''' progress; otherwise it holds lcBusy and lcIsExportMHZinAction for the whole call.
    ''' </summary>
    Public Function ExportMHZ(FileMHZin As String) As enExportMHZ
        Try
            Ins2Log("ExportMHZ", "========= Start procedure =========")
            If lcBusy Then
                Return enExportMHZ.enBusy
            End If
            ' Clearing lcIsAsync makes ExportMHZState raise ProgressMHZState directly instead of
            ' calling a worker.
            lcIsAsync = False
            lcBusy = True
            lcIsExportMHZinAction = True
            Dim Result As enExportMHZ = ACTExportMHZMain(FileMHZin)
            lcBusy = False
            lcIsExportMHZinAction = False
            Return Result
        Catch ex As Exception
            Ins2Log("ExportMHZ", ex.ToString)
            ' The error path also resets lcNoUpdateDB, which the success path leaves as it is.
            lcNoUpdateDB = False
            lcBusy = False
            lcIsExportMHZinAction = False
            Return enExportMHZ.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Needs the library to be initialised and lcCacheBTInstallation to be set; if either check
    ''' fails it returns the matching enum before any progress is reported or the temp folder is
    ''' touched.
    ''' </summary>
    Private Function ACTExportMHZMain(FileMHZin As String) As enExportMHZ
        Ins2Log("ACTExportMHZMain", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ACTExportMHZMain", "Lib not Init")
                Return enExportMHZ.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ACTExportMHZMain", "Project not Init")
                Return enExportMHZ.enProjectNotinitialise
            End If

            ExportMHZState(enStepExport.StateInit, lccTotStepExport)

            Dim Result As enExportMHZ
            ' The temp folder is cleared both before and after the export. The returned values are
            ' converted but not used to decide the result.
            Dim ClearResult As Integer = CInt(ClearFolderTemp())
            Result = ACTExportMHZ(FileMHZin)
            ClearResult = CInt(ClearFolderTemp())

            ' The Finish step is reported whatever the export returned, so progress reaches its
            ' last step even when the export fails.
            ExportMHZState(enStepExport.Finish, lccTotStepExport)

            If Result = enExportMHZ.enNoError Then
                Ins2Log("ACTExportMHZMain", "Procedure Ok")
                Return enExportMHZ.enNoError
            End If
            Return Result
        Catch ex As Exception
            Ins2Log("ACTExportMHZMain", ex.ToString)
            Return enExportMHZ.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Starts the export on a new BackgroundWorker and returns enNoError as soon as the worker is
    ''' launched. The real outcome arrives later through AsyncResult.
    ''' </summary>
    Public Function ExportMHZAsync(FileMHZin As String) As enExportMHZAsync
        Ins2Log("ExportMHZAsync", "========= Start procedure =========")
        Try
            If lcBusy Then
                Return enExportMHZAsync.enBusy
            End If
            lcBusy = True
            lcIsAsync = True
            lcIsExportMHZinAction = True
            ' The file path is passed to the worker through this shared field, so it must be set
            ' before RunWorkerAsync.
            lcFileMHZ2Exp = FileMHZin
            ' Assigning a new instance to the WithEvents field connects the backgroundWorkerExport
            ' handlers below to this worker.
            backgroundWorkerExport = New BackgroundWorker
            ' Progress reporting must be enabled, or the ReportProgress calls in ExportMHZState
            ' would throw, and that helper swallows the exception.
            backgroundWorkerExport.WorkerReportsProgress = True
            backgroundWorkerExport.RunWorkerAsync()
            Return enExportMHZAsync.enNoError
        Catch ex As Exception
            Ins2Log("ExportMHZAsync", ex.ToString)
            lcBusy = False
            lcIsExportMHZinAction = False
            Return enExportMHZAsync.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Runs the export on whatever thread calls it and raises AsyncResult from that thread. Its
    ''' dictionary holds only "ResultExportMHZ" with no "Result" key, and on the way out it clears
    ''' lcBusy but not lcIsExportMHZinAction.
    ''' </summary>
    Private Sub ExportThread()
        Dim CurrentThread As Thread
        Dim bResult As Boolean
        Dim ProjectGuid As Guid = Guid.NewGuid()
        CurrentThread = Thread.CurrentThread

        Try
            Ins2Log("ExportThread", String.Format("Start Thread {0}", CurrentThread.ManagedThreadId))
            SyncLock CurrentThread
                Dim ResultExport As enExportMHZ = ACTExportMHZMain(lcFileMHZ2Exp)
                Dim dict As New Dictionary(Of String, Object)
                Select Case ResultExport
                    Case enExportMHZ.enNoError
                        bResult = True
                    Case Else
                        bResult = False
                End Select
                dict.Add("ResultExportMHZ", ResultExport)
                RaiseEvent AsyncResult(enAsyncResultAction.ExportMHZ, bResult, dict)
            End SyncLock
        Catch ex As Exception
            Ins2Log("ExportThread", ex.ToString)
            bResult = False
            Dim dictErr As New Dictionary(Of String, Object)
            RaiseEvent AsyncResult(enAsyncResultAction.ExportMHZ, bResult, dictErr)
        End Try

        lcBusy = False
        Ins2Log("ExportThread", String.Format("End Thread {0}", CurrentThread.ManagedThreadId))
    End Sub

    ''' <summary>
    ''' Uses the same percentage rule as ImportMHZState, but through lcWorkerExport, which
    ''' backgroundWorkerExport_DoWork sets.
    ''' </summary>
    Private Sub ExportMHZState(ProgressStep As enStepExport, TotStepExport As Integer)
        Try
            If lcIsAsync Then
                lcWorkerExport.ReportProgress(CInt(ProgressStep / TotStepExport * 100))
            Else
                RaiseEvent ProgressMHZState(CInt(ProgressStep / TotStepExport * 100))
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same structure as the import worker, but only enNoError counts as success, so warnings are
    ''' not treated as a good result here.
    ''' </summary>
    Private Sub backgroundWorkerExport_DoWork(sender As Object, e As DoWorkEventArgs) Handles backgroundWorkerExport.DoWork
        Dim CurrentThread As Thread
        Dim bResult As Boolean
        Dim ProjectGuid As Guid = Guid.NewGuid()
        CurrentThread = Nothing

        Try
            ' Must be set before ACTExportMHZMain runs, because its first progress report goes
            ' through lcWorkerExport.
            lcWorkerExport = CType(sender, BackgroundWorker)
            CurrentThread = Thread.CurrentThread
            Ins2Log("ExportThread", String.Format("Start Thread {0}", CurrentThread.ManagedThreadId))
            SyncLock CurrentThread
                Dim ResultExport As enExportMHZ = ACTExportMHZMain(lcFileMHZ2Exp)
                Dim dict As New Dictionary(Of String, Object)
                Select Case ResultExport
                    Case enExportMHZ.enNoError
                        bResult = True
                    Case Else
                        bResult = False
                End Select
                dict.Add("Result", bResult)
                dict.Add("ResultExportMHZ", ResultExport)
                e.Result = dict
            End SyncLock
        Catch ex As Exception
            Ins2Log("ExportThread", ex.ToString)
            bResult = False
            Dim dictErr As New Dictionary(Of String, Object)
            dictErr.Add("Result", bResult)
            e.Result = dictErr
        End Try

        Ins2Log("ExportThread", String.Format("End Thread {0}", CurrentThread.ManagedThreadId))
    End Sub

    Private Sub backgroundWorkerExport_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles backgroundWorkerExport.ProgressChanged
        Try
            RaiseEvent ProgressMHZState(e.ProgressPercentage)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs after DoWork finishes. It clears the busy flags, takes "Result" out of the dictionary,
    ''' and raises AsyncResult with the remaining "ResultExportMHZ" entry, or with an empty
    ''' dictionary if DoWork caught an exception.
    ''' </summary>
    Private Sub backgroundWorkerExport_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles backgroundWorkerExport.RunWorkerCompleted
        Dim bResult As Boolean
        Dim dict As Dictionary(Of String, Object)
        Try
            dict = New Dictionary(Of String, Object)
            lcBusy = False
            lcIsExportMHZinAction = False
            dict = CType(e.Result, Dictionary(Of String, Object))
            bResult = CBool(dict("Result"))
            dict.Remove("Result")
            RaiseEvent AsyncResult(enAsyncResultAction.ExportMHZ, bResult, dict)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Inizializzazione"
    ''' <summary>
    ''' Creates the logger only when _Logging is set, naming it with this assembly's name and the
    ''' major, minor and revision parts of its version, and writing under _PathLogging.
    ''' </summary>
    Private Sub InitLogging()
        Try
            If _Logging Then
                lcLogger = New BtLogger(Reflection.Assembly.GetExecutingAssembly.GetName.Name, Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major, Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor, Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision, _PathLogging)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes nothing unless logging is enabled and InitLogging has already created lcLogger.
    ''' startLog is called before every entry, and any logging failure is swallowed.
    ''' </summary>
    Private Sub Ins2Log(ByVal SW_Routine As String, ByVal Info As String)
        Try
            If _Logging Then
                If lcLogger IsNot Nothing Then
                    lcLogger.startLog()
                    lcLogger.appendSLL(SW_Routine, Info)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Makes a deep copy by serializing the object graph into memory with BinaryFormatter and
    ''' reading it back. The graph must be serializable; on failure the error is logged and Nothing
    ''' is returned.
    ''' </summary>
    Private Function CloneObject(obj As Object) As Object

        Try

            Dim ms As MemoryStream = New MemoryStream()
            Dim sc As System.Runtime.Serialization.StreamingContext = New System.Runtime.Serialization.StreamingContext(System.Runtime.Serialization.StreamingContextStates.Clone)
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, sc)
            bf.Serialize(ms, obj)
            ' Rewinds the stream to its start (origin 0 is the beginning) so that Deserialize
            ' reads what was just written.
            ms.Seek(0, 0)
            Return bf.Deserialize(ms)

        Catch ex As Exception
            Ins2Log("CloneObject", ex.ToString)
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the cached installation from the database in three stages: the static type tables,
    ''' then rooms, then boxes. It returns False at the first stage that fails, and also when
    ''' lcCacheBTInstallation is Nothing, because the resulting exception is caught and logged.
    ''' </summary>
    Private Function LoadStaticDataFromProject() As Boolean
        Ins2Log("LoadStaticDataFromProject", "========= Start procedure =========")

        Try

            'Load static data by MIToolDB
            If lcSqlConnector.LoadProjectStaticData(lcDT_RT_ROOM_TYPE, lcDT_RT_FLOOR_TYPE, lcDT_RT_BOX_TYPE) = False Then
                Ins2Log("LoadStaticDataFromProject", "Error during loading project static data")
                Return False
            End If

            ' The same DataSet variable receives the room list and then the box list, and each
            ' time it is read by table name.
            Dim Result As DataSet = Nothing
            Dim DT_TMP As DataTable

            'READ project room
            If lcSqlConnector.GetListRoom(Result) = False Then
                Ins2Log("LoadStaticDataFromProject", "Error during loading room data")
                Return False
            End If

            ' The table name is fixed, so a missing table leaves DT_TMP as Nothing and the
            ' exception ends the load with False.
            DT_TMP = Result.Tables("RT_COLLECTION_ROOM")

            If DT_TMP.Rows.Count > 0 Then
                For Each DR_TMP As DataRow In DT_TMP.Rows
                    Dim TmpBTRoom As New Room
                    ' Each column is copied only when it is not DBNull, so a null value leaves
                    ' that Room property at its default.
                    If Not IsDBNull(DR_TMP("ROOM_USER_DESCR")) Then
                        TmpBTRoom.Desc = DR_TMP("ROOM_USER_DESCR")
                    End If
                    If Not IsDBNull(DR_TMP("ROOM_FLOOR_DESCR")) Then
                        TmpBTRoom.Floor = DR_TMP("ROOM_FLOOR_DESCR")
                    End If
                    If Not IsDBNull(DR_TMP("ID_ROOM")) Then
                        TmpBTRoom.ID_RT_ROOM = DR_TMP("ID_ROOM")
                    End If
                    If Not IsDBNull(DR_TMP("ROOM_TYPE_DESCR")) Then
                        TmpBTRoom.Name = DR_TMP("ROOM_TYPE_DESCR")
                    End If
                    If Not IsDBNull(DR_TMP("ROOM_FLOOR")) Then
                        TmpBTRoom.Room_Floor = DR_TMP("ROOM_FLOOR")
                    End If
                    If Not IsDBNull(DR_TMP("ROOM_TYPE")) Then
                        TmpBTRoom.Type = DR_TMP("ROOM_TYPE")
                    End If
                    If Not IsDBNull(DR_TMP("FIXED_ROW")) Then
                        TmpBTRoom.Fixed = DR_TMP("FIXED_ROW")
                    End If
                    ' Rooms are added to whatever the cache already holds, and nothing is cleared
                    ' first.
                    lcCacheBTInstallation.GetBTRooms.Add(TmpBTRoom)
                Next
            End If

            'READ project box
            If lcSqlConnector.GetListBox(Result) = False Then
                Ins2Log("LoadStaticDataFromProject", "Error during loading bix data")
                Return False
            End If
            DT_TMP = Result.Tables("RT_COLLECTION_BOX")

            If DT_TMP.Rows.Count > 0 Then
                For Each DR_TMP As DataRow In DT_TMP.Rows
                    Dim TmpBTBox As New Box
                    If Not IsDBNull(DR_TMP("BOX_DESCR")) Then
                        TmpBTBox.Desc = DR_TMP("BOX_DESCR")
                    End If
                    If Not IsDBNull(DR_TMP("ID_BOX")) Then
                        TmpBTBox.ID_RT_BOX = DR_TMP("ID_BOX")
                    End If
                    If Not IsDBNull(DR_TMP("BOX_TYPE_DESCR")) Then
                        TmpBTBox.Name = DR_TMP("BOX_TYPE_DESCR")
                    End If
                    If Not IsDBNull(DR_TMP("BOX_TYPE_DESCR")) Then
                        TmpBTBox.Name = DR_TMP("BOX_TYPE_DESCR")
                    End If
                    If Not IsDBNull(DR_TMP("BOX_TYPE")) Then
                        TmpBTBox.Type = DR_TMP("BOX_TYPE")
                    End If
                    ' ID_ROOM links each box to a room loaded in the room stage.
                    If Not IsDBNull(DR_TMP("ID_ROOM")) Then
                        TmpBTBox.ID_RT_ROOM = DR_TMP("ID_ROOM")
                    End If
                    lcCacheBTInstallation.GetBTBoxes.Add(TmpBTBox)
                Next
            End If


            ' Reaching this point means the type tables, rooms and boxes were all read. An empty
            ' room or box table still counts as success.
            Return True

        Catch ex As Exception
            Ins2Log("LoadStaticDataFromProject", ex.ToString)

        End Try

        Return False
    End Function


End Class
