' Carries out project and bus operations on an already opened project: closing by copying the
' project database file, creating, updating, listing, reading and deleting buses, and adding
' systems to a bus. Each public method returns the Busy code when lcBusy is set, and otherwise
' hands off to a private ACT function. Each ACT function logs a start line and checks first
' lcLibInit, then the cached installation lcCacheBTInstallation, before doing any work. Bus and
' system lookups run against the cached installation, or against the catalogue rows in
' lcDT_EN_BUS, while writes go through lcSqlConnector and its project transaction. Any exception
' is logged and returned as the generic error code.
Imports SqlConnector
Imports CalraVia.Core
Imports CalraVia.Core.Asynch
Imports CyneVex
Imports System.io
Imports System.collections.objectmodel
Imports BTcl
Imports System.Data.Common

Partial Public Class ConnectorInterface
    'The internal variable "lcSqlConnector is used everywere in the ConnectorInterface (partial class) to access the SQLSconnector object


    Public Function CloseProject(ByVal FileName As String) As enCloseProject
        ' The busy check sits only in the public wrappers, so ACT functions can call each other
        ' directly; for example, ACTDeleteBus calls ACTDeleteSystem without testing lcBusy again.
        If lcBusy Then Return enCloseProject.enBusy
        Return ACTCloseProject(FileName)
    End Function

    ''' <summary>
    ''' The target name is compared with DBProjectPath ignoring case. When they differ, the project
    ''' database file is copied to FileName; when they name the same file, nothing is copied.
    ''' </summary>
    Private Function ACTCloseProject(ByVal FileName As String) As enCloseProject
        Ins2Log("CloseProject", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("CloseProject", "Lib not Init")
                Return enCloseProject.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("CloseProject", "Project not Init")
                Return enCloseProject.enProjectNotinitialise
            End If

            ' ToUpper on both sides makes the match case-insensitive, so "C:\P\a.db" and
            ' "c:\p\A.DB" count as the same path and skip the copy.
            If FileName.ToUpper <> lcSqlConnector.DBProjectPath.ToUpper Then

                ' File.Copy without an overwrite flag throws if the target already exists, so any
                ' old file at FileName is removed first.
                If File.Exists(FileName) = True Then File.Delete(FileName)

                ' If the copy fails, the target may already be gone, because the delete above has
                ' run; the exception then comes back as enGenericError.
                File.Copy(lcSqlConnector.DBProjectPath, FileName)

            End If


            Return enCloseProject.enNoError
        Catch ex As Exception
            Ins2Log("CloseProject", ex.ToString)

            Return enCloseProject.enGenericError
        End Try
    End Function

    Public Function LoadProject(ByVal FileName As String, ByRef ProjectGuid As Guid) As enLoadProject
        If lcBusy Then Return enLoadProject.enBusy
        ' ProjectGuid is passed through ByRef, so whatever ACTLoadProject assigns to it reaches
        ' the caller.
        Return ACTLoadProject(FileName, ProjectGuid)
    End Function


    Public Function NewBus(ByVal BusType As Integer, ByVal Level As Integer, _
                                     ByVal User_Descr As String, ByRef ID_RT_BUS As Integer) As enNewBus
        If lcBusy Then Return enNewBus.enBusy
        Return ACTNewBus(BusType, Level, User_Descr, ID_RT_BUS)
    End Function

    ''' <summary>
    ''' Finds the catalogue row in lcDT_EN_BUS by bus type and level, then passes its ID_BUS and
    ''' DESCR to ACTSetNewBus. No match gives enNodata, and nothing is inserted.
    ''' </summary>
    Private Function ACTNewBus(ByVal BusType As Integer, ByVal Level As Integer, _
                                     ByVal User_Descr As String, ByRef ID_RT_BUS As Integer) As enNewBus
        'New Bus with user selection
        Dim ID_Bus As Integer
        Dim lcDescr As String
        Ins2Log("NewBus", "========= Start procedure =========")
        Try
            lcDescr = ""
            If Not lcLibInit Then
                Ins2Log("NewBus", "Lib not Init")
                Return enNewBus.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("NewBus", "Project not Init")
                Return enNewBus.enProjectNotinitialise
            End If

            Dim lcResult = From row In lcDT_EN_BUS _
                     Where row Is DBNull.Value = False AndAlso row("ID_BUS_TYPE") = BusType AndAlso row("Level") = Level _
                     Select row


            ' Count runs the query over the catalogue rows; the For Each below runs it again.
            If lcResult.Count = 0 Then
                Ins2Log("NewBus", "ID_BUS not found")
                Return enNewBus.enNodata
            End If

            ' If several rows match, ID_Bus and lcDescr keep the values of the last row. An empty
            ' User_Descr takes the DESCR of the first row, because it is no longer empty on later
            ' passes.
            For Each lcRow As DataRow In lcResult
                ID_Bus = CInt(lcRow("ID_BUS"))
                lcDescr = lcRow("DESCR")

                If User_Descr = "" Then User_Descr = lcDescr
            Next


            ' The caller's description and the catalogue description are both handed on. A False
            ' result becomes enErrorDuringInsert, and ID_RT_BUS holds whatever ACTSetNewBus set.
            If Not ACTSetNewBus(ID_Bus, BusType, Level, User_Descr, ID_RT_BUS, lcDescr) Then
                Return enNewBus.enErrorDuringInsert
            End If

            Ins2Log("NewBus", "Procedure Ok")
            Return enNewBus.enNoError

        Catch ex As Exception
            Ins2Log("NewBus", ex.ToString)
            Return enNewBus.enGenericError
        End Try

    End Function

    Public Function NewBus(ByVal ID_BUS As Integer, _
                                 ByVal User_Descr As String, ByRef ID_RT_BUS As Integer) As enNewBus
        If lcBusy Then Return enNewBus.enBusy
        Return ACTNewBus(ID_BUS, User_Descr, ID_RT_BUS)
    End Function

    ''' <summary>
    ''' Same flow as the type-and-level overload, but the catalogue row is looked up by ID_BUS, and
    ''' its Level and ID_BUS_TYPE are read from that row rather than given by the caller.
    ''' </summary>
    Private Function ACTNewBus(ByVal ID_BUS As Integer, _
                                 ByVal User_Descr As String, ByRef ID_RT_BUS As Integer) As enNewBus
        'New Bus from Catalogue
        Dim BusType As Integer
        Dim Level As Integer
        Dim lcDescr As String
        Ins2Log("NewBus", "========= Start procedure =========")
        Try
            lcDescr = ""
            If Not lcLibInit Then
                Ins2Log("NewBus", "Lib not Init")
                Return enNewBus.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("NewBus", "Project not Init")
                Return enNewBus.enProjectNotinitialise
            End If
            Dim lcResult = From row In lcDT_EN_BUS _
                                    Where row Is DBNull.Value = False AndAlso row("ID_BUS") = ID_BUS _
                                    Select row

            If lcResult.Count = 0 Then
                Ins2Log("NewBus", "ID_BUS not found")
                Return enNewBus.enNodata
            End If

            For Each lcRow As DataRow In lcResult
                ' Level and BusType are assigned from untyped row values, so a non-numeric cell
                ' would throw here and end as enGenericError.
                Level = lcRow("Level")
                BusType = lcRow("ID_BUS_TYPE")
                lcDescr = lcRow("DESCR")
                If User_Descr = "" Then User_Descr = lcDescr
            Next

            If Not ACTSetNewBus(ID_BUS, BusType, Level, User_Descr, ID_RT_BUS, lcDescr) Then
                Return enNewBus.enErrorDuringInsert
            End If

            Ins2Log("NewBus", "Procedure Ok")
            Return enNewBus.enNoError

        Catch ex As Exception
            Ins2Log("NewBus", ex.ToString)
            Return enNewBus.enGenericError
        End Try

    End Function


    Public Function UpdateBus(ByVal ID_RT_BUS As Integer, _
                                     ByVal User_Descr As String) As enUpdateBus
        If lcBusy Then Return enUpdateBus.enBusy
        Return ACTUpdateBus(ID_RT_BUS, User_Descr)
    End Function

    ''' <summary>
    ''' After the two state checks, all the work is in ACTUpdateBusAction, and its False result maps
    ''' to enErrorDuringUpdate.
    ''' </summary>
    Private Function ACTUpdateBus(ByVal ID_RT_BUS As Integer, _
                                     ByVal User_Descr As String) As enUpdateBus
        Ins2Log("UpdateBus", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("UpdateBus", "Lib not Init")
                Return enUpdateBus.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("UpdateBus", "Project not Init")
                Return enUpdateBus.enProjectNotinitialise
            End If

            If Not ACTUpdateBusAction(ID_RT_BUS, User_Descr) Then
                Return enUpdateBus.enErrorDuringUpdate
            End If

            Ins2Log("UpdateBus", "Procedure Ok")
            Return enUpdateBus.enNoError

        Catch ex As Exception
            Ins2Log("UpdateBus", ex.ToString)
            Return enUpdateBus.enGenericError
        End Try
    End Function

    Public Function UpdateBusInterfaceAddress(ByVal ID_RT_BUS As Integer, ByVal InterfaceAddress As String) As enUpdateBusInterfaceAddress
        If lcBusy Then Return enUpdateBusInterfaceAddress.enBusy
        Return ACTUpdateBusInterfaceAddress(ID_RT_BUS, InterfaceAddress)
    End Function

    ''' <summary>
    ''' Follows the same pattern as ACTUpdateBus. The address string is passed unchanged to
    ''' ACTUpdateBusInterfaceAddressAction.
    ''' </summary>
    Private Function ACTUpdateBusInterfaceAddress(ByVal ID_RT_BUS As Integer, ByVal InterfaceAddress As String) As enUpdateBusInterfaceAddress
        Ins2Log("UpdateBusInterfaceAddress", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("UpdateBusInterfaceAddress", "Lib not Init")
                Return enUpdateBusInterfaceAddress.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("UpdateBusInterfaceAddress", "Project not Init")
                Return enUpdateBusInterfaceAddress.enProjectNotinitialise
            End If

            If Not ACTUpdateBusInterfaceAddressAction(ID_RT_BUS, InterfaceAddress) Then
                Return enUpdateBusInterfaceAddress.enErrorDuringUpdate
            End If

            Ins2Log("UpdateBusInterfaceAddress", "Procedure Ok")
            Return enUpdateBusInterfaceAddress.enNoError

        Catch ex As Exception
            Ins2Log("UpdateBusInterfaceAddress", ex.ToString)
            Return enUpdateBusInterfaceAddress.enGenericError
        End Try
    End Function

    Public Function ListBus(ByRef Buss As List(Of BTBus)) As enListBus
        If lcBusy Then Return enListBus.enBusy
        Dim lcGUID As Guid
        ' lcGUID stays at its default empty Guid; NoGuid = True makes ACTListBus ignore it and
        ' list every cached bus.
        Return ACTListBus(lcGUID, Buss, True)
    End Function

    Public Function ListBus(ByVal ProjectGuid As Guid, ByRef Buss As List(Of BTBus)) As enListBus
        If lcBusy Then Return enListBus.enBusy
        Return ACTListBus(ProjectGuid, Buss)
    End Function

    ''' <summary>
    ''' The result holds the buses of the cached installation when ProjectGuid matches its
    ''' ID_Project, or when NoGuid is set; otherwise enNodata is returned.
    ''' </summary>
    Private Function ACTListBus(ByVal ProjectGuid As Guid, ByRef Buss As List(Of BTBus), Optional ByVal NoGuid As Boolean = False) As enListBus

        Ins2Log("ListBus", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ListBus", "Lib not Init")
                Return enListBus.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ListBus", "Project not Init")
                Return enListBus.enProjectNotinitialise
            End If

            ' Buss is replaced before the project check, so on enNodata the caller gets an empty
            ' list rather than Nothing.
            Buss = New List(Of BTBus)

            ' ID_Project is compared with the Guid text ignoring case. With NoGuid True the Guid
            ' is never the deciding factor, because Or accepts either condition.
            If lcCacheBTInstallation.ID_Project.ToUpper = ProjectGuid.ToString.ToUpper Or NoGuid Then
                'Aggiunta 20110726
                For Each lcBTbus As BTBus In lcCacheBTInstallation.GetBTBuss
                    Buss.Add(lcBTbus)
                Next

                Ins2Log("ListBus", "Procedure Ok")
                Return enListBus.enNoError
            End If

            Return enListBus.enNodata

        Catch ex As Exception
            Ins2Log("ListBus", ex.ToString)
            Return enListBus.enGenericError
        End Try

    End Function

    Public Function ReadBus(ByVal ID_RT_BUS As Integer, ByRef Bus As BTBus) As enReadBus
        If lcBusy Then Return enReadBus.enBusy
        Return ACTReadBus(ID_RT_BUS, Bus)
    End Function


    ''' <summary>
    ''' Searches the cached installation's buses for ID_RT_BUS and returns the first match through
    ''' Bus. When nothing matches, Bus is left as the caller passed it.
    ''' </summary>
    Private Function ACTReadBus(ByVal ID_RT_BUS As Integer, ByRef Bus As BTBus) As enReadBus

        Ins2Log("ReadBus", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ReadBus", "Lib not Init")
                Return enReadBus.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ReadBus", "Project not Init")
                Return enReadBus.enProjectNotinitialise
            End If

            Dim lcBBuss = lcCacheBTInstallation.GetBTBuss
            Dim lcQuery = From lcBus As BTBus In lcBBuss _
                Where lcBus.ID_RT_Bus = ID_RT_BUS _
                Select lcBus

            ' Count enumerates the query once; the For Each below enumerates it again to take the
            ' first hit.
            If lcQuery.Count = 0 Then
                Ins2Log("ReadBus", "ID_RT_BUS not found")
                Return enReadBus.enNodata
            End If

            For Each lcBBus In lcQuery
                Bus = lcBBus
                Exit For
            Next

            Ins2Log("ReadBus", "Procedure Ok")
            Return enReadBus.enNoError

        Catch ex As Exception

            Ins2Log("ReadBus", ex.ToString)

            Return enReadBus.enGenericError
        End Try
    End Function

    Public Function DeleteBus(ByVal ID_RT_BUS As Integer) As enDeleteBus
        If lcBusy Then Return enDeleteBus.enBusy
        Return ACTDeleteBus(ID_RT_BUS)
    End Function

    ''' <summary>
    ''' Deletes the bus's systems, each in the transaction of ACTDeleteSystem, then the bus in a
    ''' project transaction of its own.
    ''' </summary>
    Private Function ACTDeleteBus(ByVal ID_RT_BUS As Integer) As enDeleteBus

        Ins2Log("DeleteBus", "========= Start procedure =========")
        Try
            ' Stays False when no cached bus has the requested ID_RT_BUS, which gives enNodata at
            ' the end.
            Dim lcBusDeleted As Boolean = False


            If Not lcLibInit Then
                Ins2Log("DeleteBus", "Lib not Init")
                Return enDeleteBus.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("DeleteBus", "Project not Init")
                Return enDeleteBus.enProjectNotinitialise
            End If

            Dim lcBBuss = lcCacheBTInstallation.GetBTBuss


            For Each lcBBus In lcBBuss
                Dim lcBTBus As BTBus = lcBBus
                If lcBBus.ID_RT_Bus = ID_RT_BUS Then

                    Dim lcRet As enDeleteBus

                    '1) Se esistono dei sistemi facenti parte de Bus in raltazione da DB.System sparare un DeleteSystem
                    'Leggere i sistemi associati e chiamare delete System per ogni sistema associato al bus


                    Do Until lcBTBus.GetBTSystems.Count <= 0
                        ' Each pass reads GetBTSystems afresh and deletes only the first system
                        ' before leaving the For. Enumeration therefore restarts after every
                        ' deletion instead of continuing over a collection that the deletion may
                        ' have changed. The Do loop ends once the count is zero.
                        Dim lcBTSystems = lcBTBus.GetBTSystems
                        For Each lcBTSys In lcBTSystems
                            Dim lcSys As BTSystem = lcBTSys

                            ' Systems deleted on earlier passes stay deleted when a later one
                            ' fails, since each was committed on its own. The bus itself is then
                            ' left in place.
                            Dim lcRetDeleteSystem As enDeleteSystem = ACTDeleteSystem(lcSys.ID_RT_System)
                            If lcRetDeleteSystem <> enDeleteSystem.enNoError Then
                                ' ACTDeleteSystem has already rolled back its own transaction.
                                Return enDeleteBus.enDataInputError
                            End If
                            Exit For
                        Next
                    Loop

                    ' Begun only now: ACTDeleteSystem begins and commits a transaction of its own,
                    ' which would replace one opened before it.
                    If lcSqlConnector.BeginTransaction4Project = False Then
                        Return enDeleteBus.enDataInputError
                    End If

                    ' Runs inside the project transaction opened just above. Any result other than
                    ' enNoError rolls back only this bus delete.
                    lcRet = lcSqlConnector.DeleteBus(ID_RT_BUS)
                    If lcRet <> enDeleteBus.enNoError Then
                        lcSqlConnector.RollbackTransaction4Project()
                        Return enDeleteBus.enDataInputError
                    End If

                    If lcSqlConnector.CommitTransaction4Project() = False Then
                        ' After a failed commit, the transaction may already be closed, so
                        ' rollback is attempted only while TransactionInAction reports one still
                        ' open.
                        If lcSqlConnector.TransactionInAction Then lcSqlConnector.RollbackTransaction4Project()
                        Return enDeleteBus.enDataInputError
                    End If
                    ' The cache is updated only after the database commit succeeds. Leaving the
                    ' For right after Remove means enumeration does not go on over the changed
                    ' collection.
                    lcBBuss.Remove(lcBBus)

                    lcBusDeleted = True
                    Exit For
                End If
            Next

            If Not lcBusDeleted Then Return enDeleteBus.enNodata
            Return enDeleteBus.enNoError

        Catch ex As Exception
            Ins2Log("DeleteBus", ex.ToString)
            ' Rolls back a project transaction still open at the time of the exception, such as
            ' one begun for the bus delete.
            If lcSqlConnector.TransactionInAction Then lcSqlConnector.RollbackTransaction4Project()
            Return enDeleteBus.enGenericError
        End Try

    End Function

    Public Function NewSystem(ByVal ID_RT_BUS As Integer, ByVal ID_System As Integer, ByVal User_Descr As String, ByRef ID_RT_System As Integer) As enNewSystem
        If lcBusy Then Return enNewSystem.enBusy
        Return ACTNewSystem(ID_RT_BUS, ID_System, User_Descr, ID_RT_System)
    End Function

    ''' <summary>
    ''' Validates in three steps before writing: the target bus must be cached, the system must suit
    ''' that bus's Id_Bus, and the system must not already sit on another bus. Only then is the
    ''' insert done in a project transaction.
    ''' </summary>
    Private Function ACTNewSystem(ByVal ID_RT_BUS As Integer, ByVal ID_System As Integer, ByVal User_Descr As String, ByRef ID_RT_System As Integer) As enNewSystem
        Ins2Log("NewSystem", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("NewSystem", "Lib not Init")
                Return enNewSystem.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("NewSystem", "Project not Init")
                Return enNewSystem.enProjectNotinitialise
            End If

            Dim lcLevel As Integer
            Dim lcId_Bus As Integer

            Dim lcCBuss = lcCacheBTInstallation.GetBTBuss
            Dim lcQuery1 = From acBus As BTBus In lcCBuss _
               Where acBus.ID_RT_Bus = ID_RT_BUS _
               Select acBus

            If lcQuery1.Count = 0 Then
                Ins2Log("NewSystem", "ID_RT_BUS not found")
                Return enNewSystem.enNodata
            End If
            ' Id_Bus from the cached bus is what ValidateSystembyBus checks compatibility against.
            For Each lcBTBus As BTBus In lcQuery1
                lcId_Bus = lcBTBus.Id_Bus
                lcLevel = lcBTBus.Level
            Next

            If lcSqlConnector.ValidateSystembyBus(lcId_Bus, ID_System) = False Then
                Return enNewSystem.enSystemNotCompatible
            End If

            ' Rejects an Id_System already present on any other bus whose Id_Bus is not 0. For
            ' example, if system 12 is on bus RT 5, adding 12 to bus RT 7 returns
            ' enSystemNotCompatible, while adding it to RT 5 passes this check.
            Dim lcCBBuss = lcCacheBTInstallation.GetBTBuss
            Dim lcQuery3 = From lcBus As BTBus In lcCBBuss _
                Where lcBus.ID_RT_Bus <> ID_RT_BUS AndAlso lcBus.Id_Bus <> 0 _
                Select lcBus

            If lcQuery3.Count > 0 Then
                For Each lcBTBus As BTBus In lcQuery3
                    Dim lcBTSystems = lcBTBus.GetBTSystems
                    If lcBTSystems.Count > 0 Then
                        Dim lcQuery4 = From lcSys As BTSystem In lcBTSystems _
                                Where lcSys.Id_System = ID_System _
                                Select lcSys

                        If lcQuery4.Count > 0 Then
                            Ins2Log("NewSystem", "System already exist")
                            Return enNewSystem.enSystemNotCompatible
                        End If
                    End If
                Next
            End If

            ' The transaction opens only after all read-only checks pass, so a rejected system
            ' never opens one.
            If lcSqlConnector.BeginTransaction4Project = False Then
                Return enNewSystem.enErrorDuringInsert
            End If

            If Not ACTSetNewSystem(ID_RT_BUS, ID_System, User_Descr, ID_RT_System) Then
                ' Both branches return enErrorDuringInsert, so a failed rollback cannot be told
                ' apart from a successful one by the result.
                If lcSqlConnector.RollbackTransaction4Project = False Then
                    Return enNewSystem.enErrorDuringInsert
                Else
                    Return enNewSystem.enErrorDuringInsert
                End If

            End If

            ' On a failed commit, rollback is attempted only while TransactionInAction reports the
            ' transaction still open.
            If lcSqlConnector.CommitTransaction4Project = False Then
                If lcSqlConnector.TransactionInAction Then lcSqlConnector.RollbackTransaction4Project()
                Return enNewSystem.enErrorDuringInsert
            End If

            Ins2Log("NewSystem", "Procedure Ok")
            Return enNewSystem.enNoError

        Catch ex As Exception
            Ins2Log("NewSystem", ex.ToString)
            If lcSqlConnector.TransactionInAction Then lcSqlConnector.RollbackTransaction4Project()
            Return enNewSystem.enGenericError
        End Try

    End Function


    ''' <summary>
    ''' This overload takes no bus id and hands the request to the ACTNewSystem overload that takes
    ''' only the system id and description.
    ''' </summary>
    Public Function NewSystem(ByVal Id_System As Integer, ByVal User_Descr As String, ByRef ID_RT_System As Integer) As enNewSystem
        If lcBusy Then Return enNewSystem.enBusy
        Return ACTNewSystem(Id_System, User_Descr, ID_RT_System)
    End Function

End Class
