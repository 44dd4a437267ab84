' Room and box maintenance for the connector, served mostly from an in-memory installation cache.
' Each public entry point refuses work while lcBusy is set and otherwise hands off to a private
' ACT routine. Those routines check initialisation, resolve type and floor IDs against the lookup
' tables lcDT_RT_ROOM_TYPE and lcDT_RT_FLOOR_TYPE, and write through lcSqlConnector. They then
' mirror the change into lcCacheBTInstallation, so ListRoom and ReadRoom answer from the cache
' without a query. Deletes wrap the SQL call in a project transaction, touch the cache only after
' commit, and finish by calling UpdateRooms or UpdateBoxes with the deleted ID.
Imports CyneVex
Imports CalraVia.Core

Imports System.Data.SqlClient
Imports System.Data
Imports System.Collections.Generic
Imports CalraVia.Core.Asynch
Imports System.Data.Sql

Partial Public Class ConnectorInterface


#Region "ROOM Region"
    ''' <summary>
    ''' Resolves the room type and floor against the lookup tables and inserts the room through
    ''' lcSqlConnector.SetNewRoom. On success it adds a matching Room to the cache. ID_RT_ROOM is
    ''' ByRef and is handed to SetNewRoom, and its value after that call becomes the cached room's
    ''' key. A lookup miss returns enNodata before anything is written.
    ''' </summary>
    Private Function ACTNewRoom(ByVal User_Descr As String, ByVal RoomType As Nullable(Of Integer), ByVal RoomFloor As Nullable(Of Integer),
                                ByRef ID_RT_ROOM As Integer) As enNewRoom


        ' Stays 0 if the matched lookup row holds DBNull in that column, and that 0 is then sent
        ' to SetNewRoom as the ID.
        Dim ID_ROOM_TYPE As Integer
        Dim ID_FLOOR As Integer

        Dim strROOM_TYPE_DESCR As String = ""
        Dim strRoomFloor As String = ""
        Call Ins2Log("NewRoom", "========= Start procedure =========")
        Try
            Dim SqlResultSetNewRoom As SqlConnector.enResultSetNewRoom

            ' Both init checks come before any lookup, in the same order in every ACT routine of
            ' this class: lcLibInit first, then the cached installation.
            If lcLibInit = False Then
                Call Ins2Log("NewRoom", "Lib not Init")
                Return enNewRoom.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Call Ins2Log("NewRoom", "Project not Init")
                Return enNewRoom.enProjectNotinitialise
            End If


            ' When a type ID is given, the lookup row with that ID supplies both the ID and its
            ' description text.
            If RoomType.HasValue Then
                Dim RoomTypes = From RoomTypedr In lcDT_RT_ROOM_TYPE
                    Where CInt(RoomTypedr("ID_ROOM_TYPE")) = RoomType
                    Select RoomTypedr

                ' With more than one matching row the loop keeps overwriting, so the last row
                ' wins; for example, two rows with ID 3 leave the second row's description in
                ' strROOM_TYPE_DESCR.
                Select Case RoomTypes.Count
                    Case 0
                        Call Ins2Log("NewRoom", "ID_ROOM_TYPE not found")
                        Return enNewRoom.enNodata
                    Case Else
                        For Each RoomTyperow In RoomTypes
                            If Not IsDBNull(RoomTyperow("ID_ROOM_TYPE")) Then
                                ID_ROOM_TYPE = CInt(RoomTyperow("ID_ROOM_TYPE"))

                            End If
                            If Not IsDBNull(RoomTyperow("ROOM_TYPE_DESCR")) Then
                                strROOM_TYPE_DESCR = CStr(RoomTyperow("ROOM_TYPE_DESCR"))

                            End If

                        Next
                End Select
            Else
                Dim RoomTypes = From RoomTypedr In lcDT_RT_ROOM_TYPE
                    Where CStr(RoomTypedr("ROOM_TYPE_DESCR")) = RoomType
                    Select RoomTypedr

                Select Case RoomTypes.Count
                    Case 0
                        Call Ins2Log("NewRoom", "ID_ROOM_TYPE not found")
                        Return enNewRoom.enNodata
                    Case Else
                        For Each RoomTyperow In RoomTypes
                            If Not IsDBNull(RoomTyperow("ID_ROOM_TYPE")) Then
                                ID_ROOM_TYPE = CInt(RoomTyperow("ID_ROOM_TYPE"))

                            End If
                            If Not IsDBNull(RoomTyperow("ROOM_TYPE_DESCR")) Then
                                strROOM_TYPE_DESCR = CStr(RoomTyperow("ROOM_TYPE_DESCR"))

                            End If

                        Next
                End Select
            End If


            ' Floor resolution works like the type lookup: ID_FLOOR and the FLOOR text both come
            ' from the matched row of lcDT_RT_FLOOR_TYPE, and a miss ends the call with enNodata.
            If RoomFloor.HasValue Then
                Dim RoomFloorTypes = From RoomTypedr In lcDT_RT_FLOOR_TYPE
                    Where CInt(RoomTypedr("ID_FLOOR")) = RoomFloor
                    Select RoomTypedr

                Select Case RoomFloorTypes.Count
                    Case 0
                        Call Ins2Log("NewRoom", "ID_FLOOR not found")
                        Return enNewRoom.enNodata
                    Case Else
                        For Each RoomFloorTyperow In RoomFloorTypes
                            If Not IsDBNull(RoomFloorTyperow("ID_FLOOR")) Then
                                ID_FLOOR = CInt(RoomFloorTyperow("ID_FLOOR"))

                            End If
                            If Not IsDBNull(RoomFloorTyperow("FLOOR")) Then
                                strRoomFloor = CStr(RoomFloorTyperow("FLOOR"))

                            End If

                        Next
                End Select
            Else
                Dim RoomFloorTypes = From RoomTypedr In lcDT_RT_FLOOR_TYPE
                    Where CStr(RoomTypedr("FLOOR")) = RoomFloor
                    Select RoomTypedr

                Select Case RoomFloorTypes.Count
                    Case 0
                        Call Ins2Log("NewRoom", "ID_FLOOR not found")
                        Return enNewRoom.enNodata
                    Case Else
                        For Each RoomFloorTyperow In RoomFloorTypes
                            If Not IsDBNull(RoomFloorTyperow("ID_FLOOR")) Then
                                ID_FLOOR = CInt(RoomFloorTyperow("ID_FLOOR"))

                            End If
                            If Not IsDBNull(RoomFloorTyperow("FLOOR")) Then
                                strRoomFloor = CStr(RoomFloorTyperow("FLOOR"))

                            End If

                        Next
                End Select


            End If


            ' Both IDs are passed together with their lookup descriptions, so the stored row
            ' carries the text next to the keys. The trailing 0 is the same value later set as
            ' Fixed on the cached Room.
            SqlResultSetNewRoom = lcSqlConnector.SetNewRoom(ID_ROOM_TYPE, strROOM_TYPE_DESCR, User_Descr, ID_FLOOR, strRoomFloor, ID_RT_ROOM, 0)
            ' Zero from SetNewRoom is the only success result; any other value returns
            ' enErrorDuringInsert and leaves the cache unchanged.
            If SqlResultSetNewRoom = 0 Then

                ' The cached copy is built from the resolved values, not re-read from the
                ' database: Name receives the type description, Type the type ID, Floor the floor
                ' text and Room_Floor the floor ID.
                Dim MyNewRoom As New Room
                With MyNewRoom
                    .Desc = User_Descr
                    .Floor = strRoomFloor
                    .ID_RT_ROOM = ID_RT_ROOM
                    .Name = strROOM_TYPE_DESCR
                    .Room_Floor = ID_FLOOR
                    .Type = ID_ROOM_TYPE
                    .Fixed = 0
                End With
                ' ListRoom and ReadRoom read only the cache, so this add is what makes the new
                ' room visible to them.
                lcCacheBTInstallation.AddBTRooms(MyNewRoom)
                Call Ins2Log("NewRoom", "Procedure Ok")
                Return enNewRoom.enNoError
            Else

                Return enNewRoom.enErrorDuringInsert

            End If

        Catch ex As Exception
            ' The full exception text goes to the log and the caller only sees enGenericError; no
            ' transaction is involved in an insert, so there is nothing to roll back.
            Call Ins2Log("NewRoom", ex.ToString())
            Return enNewRoom.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Delete a Room 
    ''' </summary>
    ''' <param name="ID_RT_ROOM">Unque Identifier of room</param>
    ''' <returns>
    ''' enDeleteRoom.enNoData: No Data avaiable with thtat Unique indentifire
    ''' </returns>
    Public Function DeleteRoom(ByVal ID_RT_ROOM As Integer) As enDeleteRoom

        ' The busy flag is checked only in this wrapper; ACTDeleteRoom itself never looks at
        ' lcBusy.
        If lcBusy = True Then
            Return enDeleteRoom.enBusy
        End If
        Return ACTDeleteRoom(ID_RT_ROOM)

    End Function
    ''' <summary>
    ''' Steps run in order: find the room in the cache, refuse fixed rooms, begin the transaction,
    ''' delete in SQL, commit, remove it from the cache, then call UpdateRooms. A fixed room is
    ''' rejected before any transaction is opened.
    ''' </summary>
    Private Function ACTDeleteRoom(ByVal ID_RT_ROOM As Integer) As enDeleteRoom

        Call Ins2Log("DeleteRoom", "========= Start procedure =========")
        Try
            Dim MyBTRoom As Room = Nothing
            If lcLibInit = False Then
                Call Ins2Log("DeleteRoom", "Lib not Init")
                Return enDeleteRoom.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Call Ins2Log("DeleteRoom", "Project not Init")
                Return enDeleteRoom.enProjectNotinitialise
            End If


            ' The first cached room with the requested ID is taken, and later entries with the
            ' same ID are ignored.
            Dim MyBTRooms = lcCacheBTInstallation.GetBTRooms
            Dim row = From MyRow As Room In MyBTRooms.AsEnumerable
                Where MyRow.ID_RT_ROOM = ID_RT_ROOM
                Select MyRow


            If row.Count > 0 Then
                For Each MyRow As Room In row
                    MyBTRoom = MyRow
                    Exit For
                Next
            Else
                Return enDeleteRoom.enNodata
            End If

            If MyBTRoom Is Nothing Then
                Return enDeleteRoom.enNodata
            End If
            If MyBTRoom.Fixed <> 0 Then
                Return enDeleteRoom.enRoomFixed
            End If


            ' A failed begin is reported as enDataInputError, the same code used for a failed
            ' delete or commit, so callers cannot tell these cases apart from the return value.
            If lcSqlConnector.BeginTransaction4Project = False Then
                Return enDeleteRoom.enDataInputError
            End If

            ' The SQL layer answers with an enDeleteRoom value itself. Anything but enNoError
            ' rolls back and is remapped to enDataInputError, so an enNodata from SQL is not
            ' passed through.
            Dim SqlResult As enDeleteRoom = lcSqlConnector.DeleteRoom(ID_RT_ROOM)

            If SqlResult <> enDeleteRoom.enNoError Then
                ' The rollback result is ignored; the return code is the same whether or not the
                ' rollback succeeds.
                If lcSqlConnector.RollbackTransaction4Project = False Then
                End If
                Return enDeleteRoom.enDataInputError
            End If


            If lcSqlConnector.CommitTransaction4Project = False Then
                ' After a failed commit, a rollback is attempted only while the connector still
                ' reports an open transaction.
                If lcSqlConnector.TransactionInAction = True Then
                    If lcSqlConnector.RollbackTransaction4Project = False Then
                    End If
                End If
                Return enDeleteRoom.enDataInputError
            End If

            ' The cache entry is removed once the commit has succeeded.
            MyBTRooms.Remove(MyBTRoom)

            ' UpdateRooms runs after the room has left the cache and receives the deleted ID.
            UpdateRooms(ID_RT_ROOM)

            Return enDeleteRoom.enNoError
        Catch ex As Exception
            Call Ins2Log("DeleteRoom", ex.ToString())
            ' An exception at any step rolls back only if a transaction is still open, so a
            ' failure before BeginTransaction4Project leaves nothing to undo.
            If lcSqlConnector.TransactionInAction = True Then
                If lcSqlConnector.RollbackTransaction4Project = False Then

                End If
            End If
            Return enDeleteRoom.enGenericError
        End Try


    End Function
    ''' <summary>
    ''' A Nothing RoomType or RoomFloor means the room keeps its cached type or floor. User_Descr
    ''' has no such fallback.
    ''' </summary>
    Public Function UpdateRoom(ByVal ID_RT_ROOM As Integer, ByVal User_Descr As _
        String, ByVal RoomType As Nullable(Of Integer), ByVal RoomFloor As Nullable(Of Integer)) As enUpdateRoom

        If lcBusy = True Then
            Return enUpdateRoom.enBusy
        End If
        Return ACTUpdateRoom(ID_RT_ROOM, User_Descr, RoomType, RoomFloor)

    End Function
    ''' <summary>
    ''' Finds the cached room and takes the new type and floor from the lookup tables when given,
    ''' otherwise from that room. It writes through lcSqlConnector.UpdateRoom and, on result 0, sets
    ''' the fields of the Room taken from the cache.
    ''' </summary>
    Private Function ACTUpdateRoom(ByVal ID_RT_ROOM As Integer, ByVal User_Descr As _
        String, ByVal RoomType As Nullable(Of Integer), ByVal RoomFloor As Nullable(Of Integer)) As enUpdateRoom

        Dim ID_ROOM_TYPE As Integer
        Dim ID_FLOOR As Integer
        Dim strRoomTypeDesc As String = ""
        Dim strRoomFloor As String = ""

        Call Ins2Log("UpdateRoom", "========= Start procedure =========")
        Try
            ' Starts as a fresh Room but is replaced by the matched cache entry, so the fallback
            ' branches below read the room's current values.
            Dim MyBTRoom As New Room
            Dim rows As IEnumerable(Of Room)
            Dim SqlResult As SqlConnector.enResultUpdateRoom

            If lcLibInit = False Then
                Call Ins2Log("UpdateRoom", "Lib not Init")
                Return enUpdateRoom.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Call Ins2Log("UpdateRoom", "Project not Init")
                Return enUpdateRoom.enProjectNotinitialise
            End If


            rows = From myRooms In lcCacheBTInstallation.GetBTRooms()
                Where (CInt(myRooms.ID_RT_ROOM) = ID_RT_ROOM)
                Select myRooms


            ' An unknown ID ends with enNodata before any lookup or SQL call. If several cached
            ' rooms share the ID, the loop leaves MyBTRoom on the last one.
            If rows.Count = 0 Then
                Call Ins2Log("UpdateRoom", "ID_RT_ROOM not found")
                Return enUpdateRoom.enNodata

            Else
                For Each row As Room In rows
                    MyBTRoom = row
                    If MyBTRoom.Fixed <> 0 Then

                    End If
                Next
            End If

            ' Type resolution matches ACTNewRoom: the last matching lookup row supplies both
            ' ID_ROOM_TYPE and its description.
            If RoomType.HasValue Then
                Dim RoomTypes = From RoomTypedr In lcDT_RT_ROOM_TYPE
                    Where CInt(RoomTypedr("ID_ROOM_TYPE")) = RoomType
                    Select RoomTypedr

                Select Case RoomTypes.Count
                    Case 0
                        Call Ins2Log("UpdateRoom", "ID_ROOM_TYPE not found")
                        Return enUpdateRoom.enNodata
                    Case Else
                        For Each RoomTyperow In RoomTypes
                            If Not IsDBNull(RoomTyperow("ID_ROOM_TYPE")) Then
                                ID_ROOM_TYPE = CInt(RoomTyperow("ID_ROOM_TYPE"))

                            End If
                            If Not IsDBNull(RoomTyperow("ROOM_TYPE_DESCR")) Then
                                strRoomTypeDesc = CStr(RoomTyperow("ROOM_TYPE_DESCR"))

                            End If

                        Next
                End Select
            Else
                ' With no type given, the cached Type and Name are written back unchanged; for
                ' example, a room cached with Type 2 is saved again with type 2 and its existing
                ' description.
                ID_ROOM_TYPE = CInt(MyBTRoom.Type)
                strRoomTypeDesc = MyBTRoom.Name
            End If

            If RoomFloor.HasValue Then
                Dim RoomFloorTypes = From RoomTypedr In lcDT_RT_FLOOR_TYPE
                    Where CInt(RoomTypedr("ID_FLOOR")) = RoomFloor
                    Select RoomTypedr

                Select Case RoomFloorTypes.Count
                    Case 0
                        Call Ins2Log("UpdateRoom", "ID_FLOOR not found")
                        Return enUpdateRoom.enNodata
                    Case Else
                        For Each RoomFloorTyperow In RoomFloorTypes
                            If Not IsDBNull(RoomFloorTyperow("ID_FLOOR")) Then
                                ID_FLOOR = CInt(RoomFloorTyperow("ID_FLOOR"))

                            End If
                            If Not IsDBNull(RoomFloorTyperow("FLOOR")) Then
                                strRoomFloor = CStr(RoomFloorTyperow("FLOOR"))

                            End If

                        Next
                End Select
            Else
                ' The floor fallback works the same way, reusing Room_Floor as the ID and Floor as
                ' the text.
                ID_FLOOR = CInt(MyBTRoom.Room_Floor)
                strRoomFloor = MyBTRoom.Floor

            End If


            ' User_Descr is always written, even when only type or floor changes, so a caller must
            ' pass the current description to keep it.
            SqlResult = lcSqlConnector.UpdateRoom(ID_RT_ROOM, ID_ROOM_TYPE, strRoomTypeDesc,
                User_Descr, ID_FLOOR, strRoomFloor)

            ' Zero is success; any other result returns enErrorDuringUpdate and the cached room
            ' keeps its old values.
            If SqlResult = 0 Then

                ' ID_RT_ROOM is set again to the value it was matched on, and Fixed is not touched
                ' here.
                With MyBTRoom
                    .Desc = User_Descr


                    .Floor = strRoomFloor
                    .ID_RT_ROOM = ID_RT_ROOM
                    .Name = strRoomTypeDesc
                    .Room_Floor = ID_FLOOR
                    .Type = ID_ROOM_TYPE
                End With

                Call Ins2Log("UpdateRoom", "Procedure Ok")
                Return enUpdateRoom.enNoError
            Else
                Return enUpdateRoom.enErrorDuringUpdate

            End If

        Catch ex As Exception
            Call Ins2Log("UpdateRoom", ex.ToString())
            Return enUpdateRoom.enGenericError
        End Try


    End Function
    ''' <summary>
    ''' This overload has no project filter: it passes Nothing as the GUID together with NoGuid
    ''' True, so the project comparison in ACTListRoom does not decide the result.
    ''' </summary>
    Public Function ListRoom(ByRef BTRooms As List(Of Room)) As enListRoom

        If lcBusy = True Then
            Return enListRoom.enBusy
        End If

        Return ACTListRoom(Nothing, BTRooms, True)


    End Function
    ''' <summary>
    ''' Rooms come back only when ProjectGuid matches the cached installation's ID_Project, compared
    ''' as upper-cased strings.
    ''' </summary>
    Public Function ListRoom(ByVal ProjectGuid As Guid, ByRef BTRooms As List(Of Room)) As enListRoom

        If lcBusy = True Then
            Return enListRoom.enBusy
        End If

        Return ACTListRoom(ProjectGuid, BTRooms)


    End Function
    Private Function ACTListRoom(ByVal ProjectGuid As Guid, ByRef BTRooms As List(Of Room), Optional ByVal NoGuid As Boolean = False) As enListRoom

        Call Ins2Log("ListRoom", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Call Ins2Log("ListRoom", "Lib not Init")
                Return enListRoom.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Call Ins2Log("ListRoom", "Project not Init")
                Return enListRoom.enProjectNotinitialise
            End If
            ' BTRooms is replaced by a new list on every path past the init checks, so on enNodata
            ' the caller gets an empty list, not its previous contents.
            BTRooms = New List(Of Room)

            ' Or evaluates both sides, so the string comparison runs even when NoGuid is True.
            ' Upper-casing both sides lets, for example, an ID_Project stored in capitals match
            ' the GUID's lowercase text form.
            If lcCacheBTInstallation.ID_Project.ToUpper = ProjectGuid.ToString.ToUpper Or NoGuid = True Then

                ' An empty cache gives enNodata even for the right project, with BTRooms left as
                ' an empty list.
                If lcCacheBTInstallation.GetBTRooms.Count = 0 Then
                    Return enListRoom.enNodata
                End If
                For Each myRoom As Room In lcCacheBTInstallation.GetBTRooms
                    BTRooms.Add(myRoom)
                Next
                Return enListRoom.enNoError

            End If
            ' A project mismatch is reported with the same enNodata code as an empty cache.
            Return enListRoom.enNodata

        Catch ex As Exception
            Call Ins2Log("ListRoom", ex.ToString())
            Return enListRoom.enGenericError
        End Try


    End Function


    ''' <summary>
    ''' Same busy gate as the other public entry points; on success BTRoom receives the cached
    ''' entry.
    ''' </summary>
    Public Function ReadRoom(ByVal ID_RT_ROOM As Integer, ByRef BTRoom As Room) As enReadRoom

        If lcBusy = True Then
            Return enReadRoom.enBusy
        End If
        Return ACTReadRoom(ID_RT_ROOM, BTRoom)

    End Function

    ''' <summary>
    ''' Returns the first cached room with the requested ID through BTRoom. On enNodata or an error,
    ''' BTRoom keeps whatever the caller passed in.
    ''' </summary>
    Private Function ACTReadRoom(ByVal ID_RT_ROOM As Integer, ByRef BTRoom As Room) As enReadRoom


        Call Ins2Log("ReadRoom", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Call Ins2Log("ReadRoom", "Lib not Init")
                Return enReadRoom.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Call Ins2Log("ReadRoom", "Project not Init")
                Return enReadRoom.enProjectNotinitialise
            End If

            Dim MyBTBuss = lcCacheBTInstallation.GetBTBuss
            Dim myRooms = From myroom As Room In lcCacheBTInstallation.GetBTRooms.AsEnumerable
                Where CInt(myroom.ID_RT_ROOM) = ID_RT_ROOM
                Select myroom
            If myRooms.Count = 0 Then
                Call Ins2Log("ReadRoom", "ID_RT_ROOM not found")
                Return enReadRoom.enNodata
            End If
            For Each myroom As Room In myRooms
                BTRoom = myroom
                Return enReadRoom.enNoError
            Next
            Return enReadRoom.enNodata

        Catch ex As Exception
            Call Ins2Log("ReadRoom", ex.ToString())
            Return enReadRoom.enGenericError
        End Try


    End Function
#End Region

#Region "Box Region"

    ''' <summary>
    ''' Busy gate before ACTNewBox; ID_RT_BOX is ByRef and passed straight through.
    ''' </summary>
    Public Function NewBox(ByVal User_Descr As String, ByVal BoxType As Nullable(Of Integer), ByVal ID_RT_ROOM As Nullable(Of Integer),
                           ByRef ID_RT_BOX As Integer) As enNewBox

        If lcBusy = True Then
            Return enNewBox.enBusy
        End If

        Return ACTNewBox(User_Descr, BoxType, ID_RT_ROOM, ID_RT_BOX)

    End Function
    Public Function DeleteBox(ByVal ID_RT_BOX As Integer) As enDeleteBox

        If lcBusy = True Then
            Return enDeleteBox.enBusy
        End If
        Return ACTDeleteBox(ID_RT_BOX)

    End Function
    ''' <summary>
    ''' Unlike ACTDeleteRoom, there is no cache lookup or Fixed check before the SQL delete. The box
    ''' is looked for in the cache only after commit, so an ID absent from the cache still returns
    ''' enNoError once SQL succeeds.
    ''' </summary>
    Private Function ACTDeleteBox(ByVal ID_RT_BOX As Integer) As enDeleteBox


        Call Ins2Log("DeleteBox", "========= Start procedure =========")
        Try
            If lcLibInit = False Then
                Call Ins2Log("DeleteBox", "Lib not Init")
                Return enDeleteBox.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Call Ins2Log("DeleteBox", "Project not Init")
                Return enDeleteBox.enProjectNotinitialise
            End If


            ' The transaction steps match ACTDeleteRoom: begin, delete, then commit. Each failure
            ' becomes enDataInputError, and a rollback is tried where a transaction may still be
            ' open.
            If lcSqlConnector.BeginTransaction4Project = False Then
                Return enDeleteBox.enDataInputError
            End If

            ' Any SQL result other than enNoError is remapped to enDataInputError after the
            ' rollback attempt, whatever its specific value.
            Dim SqlResult As enDeleteBox = lcSqlConnector.DeleteBox(ID_RT_BOX)
            If SqlResult <> enDeleteBox.enNoError Then
                If lcSqlConnector.RollbackTransaction4Project = False Then
                End If
                Return enDeleteBox.enDataInputError
            End If

            If lcSqlConnector.CommitTransaction4Project = False Then
                If lcSqlConnector.TransactionInAction = True Then
                    If lcSqlConnector.RollbackTransaction4Project = False Then
                    End If
                End If
                Return enDeleteBox.enDataInputError
            End If

            ' The cache is changed only after a successful commit, and only the first matching
            ' entry is removed.
            Dim myBTBoxes = lcCacheBTInstallation.GetBTBoxes
            Dim rows = From myBox As Box In myBTBoxes.AsEnumerable Where myBox.ID_RT_BOX = ID_RT_BOX Select myBox
            If rows.Count > 0 Then
                For Each myBox As Box In rows
                    myBTBoxes.Remove(myBox)
                    Exit For
                Next
            End If

            ' UpdateBoxes is called with the deleted ID even when no cached box matched.
            UpdateBoxes(ID_RT_BOX)

            Return enDeleteBox.enNoError


        Catch ex As Exception
            Call Ins2Log("DeleteBox", ex.ToString())
            ' As in ACTDeleteRoom, a rollback after an exception happens only while the connector
            ' reports an open transaction.
            If lcSqlConnector.TransactionInAction = True Then
                If lcSqlConnector.RollbackTransaction4Project = False Then

                End If
            End If
            Return enDeleteBox.enGenericError
        End Try


    End Function

    ''' <summary>
    ''' Passes Nothing and True to ACTListBox, the same arguments the parameterless ListRoom
    ''' overload passes to ACTListRoom.
    ''' </summary>
    Public Function ListBox(ByRef BTBoxes As List(Of Box)) As enListBox

        If lcBusy = True Then
            Return enListBox.enBusy
        End If
        Return ACTListBox(Nothing, BTBoxes, True)

    End Function
#End Region


End Class
