' Imports an MHZ archive into the current project and keeps the in-memory caches in step with
' database changes. ACTImportMHZ checks the DTD and the archive and empties a tempMHZ working
' folder. It unpacks the archive there through ACTImportUnzipFile, can back up the project
' database file into the same folder, then imports the _L3 and _L2 XML files in that order through
' MainImportSingleXML and finally realigns device icons and collection object counts. UpdateRooms
' and UpdateBoxes move devices from a deleted room or box to the default one, first in the
' database and then in lcCacheBtDevice. ClearFolderTemp removes the working folder afterwards, and
' each function logs its start and turns exceptions into a False or error result instead of
' raising them.
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.Math
Imports CalraVia.Magrathea.BTLogger
Imports CalraVia.Magrathea.SQLObject
Imports CalraVia.Core
Partial Public Class ConnectorInterface

#Region "Private function"

    ''' <summary>
    ''' Sets Num_Obj of each scenario-derived collection on the given bus to the number of key
    ''' objects, across all cached devices, whose ID_RT_Collection equals that collection's ID.
    ''' Returns False only when an exception is caught, for example when lcCacheBtDevice is Nothing
    ''' and the query over it throws.
    ''' </summary>
    Private Function UpdateCollection(ByVal ID_RT_BUS As Integer) As Boolean
        Ins2Log("UpdateCollection", "========= Start procedure =========")
        Try
            For Each item In From instBTBus In lcCacheBTInstallation.GetBTBuss
                             From instBTSys In instBTBus.GetBTSystems
                             From instCol In instBTSys.GetBTCollections
                             Where instBTBus.ID_RT_Bus = ID_RT_BUS AndAlso instCol.Derived_From_ID_RT_Collection = CyneVex.BTCollection.enCollection.Scenari
                             Select instCol
                Dim tmpCol As CyneVex.BTCollection = CType(item, CyneVex.BTCollection)
                Dim IdCollection As Integer = tmpCol.ID_RT_Collection
                Dim myCollection = From myBtd In lcCacheBtDevice
                                   From myKeyOBJ In myBtd.GetKeyObjects
                                   Where Not myKeyOBJ.ID_RT_Collection <> IdCollection
                                   Select myKeyOBJ
                Dim NumObj = myCollection.Count
                Ins2Log("UpdateCollection", String.Format("Update collection:{0} to NumObj:{1}", IdCollection, myCollection.Count))
                Dim TempResult As enUpdateCollection = enUpdateCollection.enNoError
                Select Case TempResult
                    Case enUpdateCollection.enNoError
                        tmpCol.Num_Obj = NumObj
                End Select
            Next
            Return True
        Catch excp As Exception
            Ins2Log("UpdateCollection", excp.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves everything in a room being deleted to lcDefaultID_RT_ROOM, first in the database
    ''' through UpdateRoom4Device_KO and then in the cache, only when the database reports
    ''' enNoError. Any other database result leaves the cache as it is and still returns True; False
    ''' means an exception was caught and logged.
    ''' </summary>
    Private Function UpdateRooms(ByVal ID_RT_ROOMDelete As Integer) As Boolean
        Ins2Log("UpdateRoom", "========= Start procedure =========")
        Try
            Dim TempResult As SqlConnector.enResultUpdateRoom4Device_KO = lcSqlConnector.UpdateRoom4Device_KO(ID_RT_ROOMDelete, lcDefaultID_RT_ROOM)
            Select Case TempResult
                Case SqlConnector.enResultUpdateRoom4Device_KO.enNoError
                    ' With no device cache loaded only the database is updated.
                    If lcCacheBtDevice IsNot Nothing Then
                        Dim fromIn As IEnumerable(Of CyneVex.BTDevice) = From btd In lcCacheBtDevice Where btd.ID_RT_Room = ID_RT_ROOMDelete Select btd
                        ' Count runs the query once and the For Each runs it again; the loop
                        ' changes a property of each cached device, not the collection being
                        ' enumerated.
                        If fromIn.Count > 0 Then
                            For Each btDevice In fromIn
                                btDevice.ID_RT_Room = lcDefaultID_RT_ROOM
                            Next
                        End If

                        ' A key object that lies in the deleted room is moved to the default
                        ' room too, as the database does; its device keeps its own room.
                        Dim fromOut As IEnumerable(Of CyneVex.KeyObject) = From btd In lcCacheBtDevice
                                                                                 From kObj In btd.GetKeyObjects
                                                                                 Where kObj.ID_RT_Room = ID_RT_ROOMDelete
                                                                                 Select kObj
                        If fromOut.Count > 0 Then
                            For Each kObj In fromOut
                                kObj.ID_RT_Room = lcDefaultID_RT_ROOM
                            Next
                        End If
                    End If
            End Select

            Return True
        Catch excp As Exception
            Ins2Log("UpdateRoom", excp.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as UpdateRooms, with lcDefaultID_RT_BOX as the target; only devices are moved
    ''' here, key objects are left untouched.
    ''' </summary>
    Private Function UpdateBoxes(ByVal ID_RT_BoxDelete As Integer) As Boolean
        Ins2Log("UpdateBox", "========= Start procedure =========")
        Try
            Dim TempResult As SqlConnector.enResultUpdateBox4Device_KO = lcSqlConnector.UpdateBox4Device_KO(ID_RT_BoxDelete, lcDefaultID_RT_BOX)
            Select Case TempResult
                Case SqlConnector.enResultUpdateBox4Device_KO.enNoError

                    If lcCacheBtDevice IsNot Nothing Then
                        Dim fromIn As IEnumerable(Of CyneVex.BTDevice) = From btd In lcCacheBtDevice Where btd.ID_RT_Box = ID_RT_BoxDelete Select btd
                        If fromIn.Count > 0 Then
                            For Each btDevice In fromIn
                                btDevice.ID_RT_Box = lcDefaultID_RT_BOX
                            Next
                        End If
                    End If
            End Select

            Return True
        Catch excp As Exception
            Ins2Log("UpdateBox", excp.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an enImportMHZ code. PROJECT_ID is passed by reference to each MainImportSingleXML
    ''' call, and BCKPrjSRC and BCKPrjDST are set only when lcIsInsertMHZ is True, to the project
    ''' database path and the path of its copy inside tempMHZ.
    ''' </summary>
    Private Function ACTImportMHZ(ByVal FileMHZin As String, ByRef PROJECT_ID As Guid, ByRef BCKPrjSRC As String, ByRef BCKPrjDST As String) As enImportMHZ
        Dim FlagOKImport As Boolean
        Dim FlagOKManage As Boolean
        Ins2Log("ACTImportXML", "========= Start procedure =========")
        Try
            Dim filename As String = ""

            Dim retResult As enImportMHZ

            ' The DTD is looked up in the application's own folder and later copied beside each
            ' XML; without it no import starts.
            Dim pathFileDTD As String = Path.Combine(My.Application.Info.DirectoryPath, "XML_exchange_rule.dtd")

            Dim FileNAMEnoEXT As String = Path.GetFileNameWithoutExtension(FileMHZin)

            Dim ii As Long
            If File.Exists(pathFileDTD) = False Then
                Return enImportMHZ.enFileDTDnotFound
            End If
            If File.Exists(FileMHZin) = False Then
                Return enImportMHZ.enMHZNotFound
            End If

            Dim FolderOUT As String = System.IO.Path.Combine(_PathWorking, "tempMHZ")


            Dim TMPFilett() As String
            If Directory.Exists(FolderOUT) = False Then
                Directory.CreateDirectory(FolderOUT)
            Else

                'cancella tutto temp prima
                TMPFilett = Directory.GetFiles(FolderOUT)
                ' For an empty folder GetFiles returns an empty array, LBound 0 and UBound -1, so
                ' the loop does not run. Files that cannot be deleted are left in place without
                ' any log entry.
                For ii = LBound(TMPFilett) To UBound(TMPFilett)
                    Try
                        System.IO.File.Delete(TMPFilett(ii))
                    Catch ex As Exception

                    End Try
                Next
            End If


            ImportMHZState(enStepImport.UnPackMHZ, lccTotStepImport)

            ' A False here covers a missing archive, a missing folder and any unpack failure, all
            ' reported as enMHZNotValid.
            If ACTImportUnzipFile(FileMHZin, FolderOUT) = False Then
                Return enImportMHZ.enMHZNotValid
            End If
            ' The backup goes into the same tempMHZ folder as the unpacked files, after unpacking,
            ' so the emptying done by ACTImportUnzipFile does not remove it.
            If lcIsInsertMHZ Then
                Dim BCKPrjDir As String
                BCKPrjSRC = lcSqlConnector.DBProjectPath
                BCKPrjDir = Path.Combine(_PathWorking, "tempMHZ")
                If Directory.Exists(BCKPrjDir) = False Then
                    Directory.CreateDirectory(BCKPrjDir)
                End If

                BCKPrjDST = Path.Combine(BCKPrjDir, Path.GetFileName(lcSqlConnector.DBProjectPath))

                Ins2Log("ACTImportMHZMain", String.Format("Backup current project to{0}", BCKPrjDST))
                If File.Exists(BCKPrjDST) = True Then
                    File.Delete(BCKPrjDST)
                End If
                ' The project connection is closed before the file copy; the Finally reopens it
                ' even when the copy throws, and that exception then reaches the outer Catch as
                ' enGenericError.
                lcSqlConnector.CloseConnectionProject()

                Try
                    File.Copy(BCKPrjSRC, BCKPrjDST)
                Finally
                    lcSqlConnector.OpenConnectionProject(BCKPrjSRC)
                End Try
            End If

            filename = ""
            ' The warning list is reset before the imports, so the check at the end counts only
            ' warnings added during this run.
            lcWarningImportMHZ = New List(Of String)

            ImportMHZState(enStepImport.ImportL3, lccTotStepImport)

            filename = ""

            ' The first file whose name ends in _L3.XML in any case, or an empty string when none exists.
            ' Path.Combine(FolderOUT, "") is then the folder itself, File.Exists is False for
            ' it, and this level is skipped.
            filename = Path.GetFileName(If(Directory.GetFiles(FolderOUT).FirstOrDefault(Function(f) f.ToUpper.EndsWith("_L3.XML")), ""))
            If File.Exists(Path.Combine(FolderOUT, filename)) = True Then
                filename = Path.Combine(FolderOUT, filename)
                ' The DTD is copied beside the XML under the name that the DOCTYPE of MakeDoctype
                ' gives, e.g. PRJ_L3.XML gives PRJ_L3.dtd.
                File.Copy(pathFileDTD, Path.ChangeExtension(filename, ".dtd"))
                ' Level 3 is imported before level 2. Any result other than the two success codes
                ' returns at once, so the _L2 file is not imported and the icon and collection
                ' updates below do not run.
                retResult = MainImportSingleXML(filename, 3, PROJECT_ID)
                Select Case retResult
                    Case enImportMHZ.enNoError, enImportMHZ.enNoErrorWithWarning
                        FlagOKImport = True
                    Case Else
                        Return retResult
                End Select
            End If

            filename = ""

            filename = Path.GetFileName(If(Directory.GetFiles(FolderOUT).FirstOrDefault(Function(f) f.ToUpper.EndsWith("_L2.XML")), ""))
            If File.Exists(Path.Combine(FolderOUT, filename)) = True Then
                filename = Path.Combine(FolderOUT, filename)
                ' File.Copy does not overwrite; the folder was emptied before unpacking, so it
                ' throws only if the archive itself held a .dtd of that name, and the outer Catch
                ' then returns enGenericError.
                File.Copy(pathFileDTD, Path.ChangeExtension(filename, ".dtd"))

                retResult = MainImportSingleXML(filename, 2, PROJECT_ID)
                Select Case retResult
                    Case enImportMHZ.enNoError, enImportMHZ.enNoErrorWithWarning
                        FlagOKManage = True
                    Case Else
                        Return retResult
                End Select
            End If

            ' Icons are aligned for every cached device after both levels are imported, whether or
            ' not either file was present.
            If lcCacheBtDevice IsNot Nothing Then
                If lcCacheBtDevice.Count > 0 Then
                    For Each BTDevice In lcCacheBtDevice
                        AlignID_ICON4KO(BTDevice)
                    Next
                End If
            End If

            ' Collection counts are recomputed for every bus; a failure inside UpdateCollection is
            ' only logged there and does not change the result here.
            For Each btBUS In lcCacheBTInstallation.GetBTBuss
                UpdateCollection(btBUS.ID_RT_Bus)
            Next

            ' Example: with no _L3 or _L2 file in the archive both flags stay False and the result
            ' is enNoDataImported, even though icons and collections were already updated above.
            If FlagOKManage = False And FlagOKImport = False Then

                Ins2Log("ACTImportXML", "Nothing to import")
                Return enImportMHZ.enNoDataImported
            End If
            If lcWarningImportMHZ.Count > 0 Then
                Ins2Log("ACTImportXML", "Procedure Ok but with warning")
                Return enImportMHZ.enNoErrorWithWarning
            Else
                Ins2Log("ACTImportXML", "Procedure Ok")
                Return enImportMHZ.enNoError
            End If

        Catch excp As Exception
            Ins2Log("ACTImportXML", excp.ToString)

            Return enImportMHZ.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Unpacks FileMHZin into FolderIn after deleting the files already there. Both must exist,
    ''' otherwise an exception is thrown and turned into False by the Catch, as is any exception
    ''' raised while unpacking.
    ''' </summary>
    Private Function ACTImportUnzipFile(ByVal FileMHZin As String, ByVal FolderIn As String) As Boolean
        Ins2Log("ACTImportUnzipFile", "========= Start procedure =========")
        Try

            Dim istmpresult As Integer
            Dim ii As Long
            Dim TMPFilett() As String

            ' The Boolean is stored in an Integer as -1 or 0; comparing it with True converts True
            ' to -1 as well, so the test gives the expected answer.
            istmpresult = File.Exists(FileMHZin)
            If istmpresult = True Then
                istmpresult = Directory.Exists(FolderIn)
                If istmpresult = True Then
                    'cancella tutto temp prima
                    TMPFilett = Directory.GetFiles(FolderIn)
                    For ii = LBound(TMPFilett) To UBound(TMPFilett)
                        Try
                            System.IO.File.Delete(TMPFilett(ii))
                        Catch ex As Exception

                        End Try
                    Next
                    Utils.BTUtil.UnzipAll(FileMHZin, "", FolderIn)
                    Ins2Log("ACTImportUnzipFile", "Procedure Ok")

                    Return True
                Else
                    Throw New Exception("ERR:Destination folder not exist")
                End If
            Else
                Throw New Exception("ERR:file not found")
            End If
        Catch excp As Exception
            Ins2Log("ACTImportUnzipFile", excp.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the tempMHZ folder under _PathWorking; a folder that does not exist counts as
    ''' success.
    ''' </summary>
    Private Function ClearFolderTemp() As Boolean
        Ins2Log("ClearFolderTemp", "========= Start procedure =========")
        Try

            Dim FolderOUT As String = System.IO.Path.Combine(_PathWorking, "tempMHZ")
            Dim istmpresult As Integer
            Dim ii As Long
            Dim TMPFilett() As String
            istmpresult = Directory.Exists(FolderOUT)
            If istmpresult = False Then
                Return True
            End If
            'cancella tutto temp prima
            TMPFilett = Directory.GetFiles(FolderOUT)
            For ii = LBound(TMPFilett) To UBound(TMPFilett)
                Try
                    System.IO.File.Delete(TMPFilett(ii))
                Catch ex As Exception

                End Try
            Next
            ' Directory.Delete without the recursive flag throws when a subfolder or an
            ' undeletable file remains, so the function then returns False with the folder still
            ' present.
            System.IO.Directory.Delete(FolderOUT)
            Ins2Log("ClearFolderTemp", "Procedure Ok")
            Return True
        Catch excp As Exception
            Ins2Log("ClearFolderTemp", excp.ToString)
            Return False
        End Try
    End Function

#End Region

End Class
