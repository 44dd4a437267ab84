Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager
Imports System.Data.SQLite

Public Class PlantTests

    <Fact>
    Public Sub NewProjectIsSavedAndLoadedBack()
        Using P As New Plant
            Dim L = P.WithProject().Library
            Dim IdBus, IdSys, IdRoom, IdBox As Integer
            ' A bus, system, room and box are created so the saved file holds one of each to be
            ' read back.
            L.NewBus(2, "Local", IdBus)
            L.NewSystem(IdBus, 1, "Lights", IdSys)
            L.NewRoom("Kitchen", 1, 0, IdRoom)
            L.NewBox("Box A", 3, IdRoom, IdBox)
            Dim Saved = IO.Path.Combine(P.Folder, "saved.db")
            ' CloseProject writes the open project to the given path. The file is then edited
            ' directly, outside the library.
            Assert.Equal(ConnectorInterface.enCloseProject.enNoError, L.CloseProject(Saved))
            ' ID_Project is held as a string. It is parsed here to compare it with the Guid that
            ' LoadProject returns.
            Dim Project = Guid.Parse(L.BTInstallation.ID_Project)
            Using C As New SQLiteConnection("data source=" & Saved)
                C.Open()
                ' The device, key object and link rows are written straight into the saved file.
                ' Any device found after loading must therefore come from the database, not from
                ' memory. Device 100 and key object 5 are the catalogue rows made by Plant.
                Call New SQLiteCommand("INSERT INTO RT_DEVICE (ID_RT_DEVICE,ID_DEVICE,ID_BUS,ID_SYSTEM,ID_ROOM,ID_BOX) VALUES (7,100,1,1,1,1);" &
                    "INSERT INTO RT_OBJECT (ID_RT_OBJECT,KEY_OBJECT,ID_COLLECTION,SLOT,SLOT_SIZE) VALUES (70,5,10001,1,1);" &
                    "INSERT INTO RT_AS_KO_DEVICE (ID_RT_DEVICE,ID_RT_OBJECT) VALUES (7,70);", C).ExecuteNonQuery()
            End Using
            ' Pooled connections would keep the saved file open. Clearing them frees it before the
            ' library loads it.
            SQLiteConnection.ClearAllPools()

            ' Another project is opened first, so the assertions below prove LoadProject replaced
            ' it.
            L.NewProject("Other", "1", Guid.NewGuid)
            Dim Loaded As Guid
            Assert.Equal(ConnectorInterface.enLoadProject.enNoError, L.LoadProject(Saved, Loaded))
            Assert.Equal(Project, Loaded)
            ' Loading copies the file into the working folder, named by the project's Guid.
            Assert.True(IO.File.Exists(IO.Path.Combine(P.Folder, Project.ToString & ".db")))
            Assert.Equal("Flat", L.BTInstallation.Name)
            Dim Sys = L.BTInstallation.GetBTBuss.Single.GetBTSystems.Single
            ' The system carries two collections and two groups, as many as the rows Plant puts in
            ' RIF_MH_COLLECTION_OBJECTS and RIF_ANA_GROUP.
            Assert.Equal({2, 2}, {Sys.GetBTCollections.Count, Sys.GetBTGroups.Count})
            Assert.Equal("Box A", L.BTInstallation.GetBTBoxes.Single.Desc)
            ' The only device is the one inserted by SQL. Its name "Actuator" is read from
            ' catalogue device 100.
            Dim Device = L.BTFlatPlant.Single
            Assert.Equal("Actuator", Device.Name)
            ' The raw row gave the key object system 1. The assertion holds because the first
            ' system created got id 1.
            Assert.Equal(IdSys, Device.GetKeyObjects.Single.ID_RT_System)

            ' Deleting a box moves its devices to the default box.
            Assert.Equal(ConnectorInterface.enDeleteBox.enNoError, L.DeleteBox(IdBox))
            ' The same Device object shows the change, so DeleteBox updates the loaded device in
            ' place, and box 0 is the default box.
            Assert.Equal(0, Device.ID_RT_Box)
        End Using
    End Sub

    <Fact>
    Public Sub LoadingAMissingFileIsFileNotFound()
        Using P As New Plant
            Dim Loaded As Guid
            ' A path with no file answers enFileNotFound, not an exception.
            Assert.Equal(ConnectorInterface.enLoadProject.enFileNotFound, P.WithProject().Library.LoadProject(IO.Path.Combine(P.Folder, "none.db"), Loaded))
        End Using
    End Sub

    <Fact>
    Public Sub BusesSystemsGroupsRoomsBoxesAndAuxAreKept()
        Using P As New Plant
            Dim L = P.WithProject().Library
            Dim IdBus, IdRiser, IdSys, IdRoom, IdBox As Integer
            Assert.Equal(ConnectorInterface.enNewBus.enNoError, L.NewBus(2, "Local", IdBus))
            ' The first argument picks the catalogue bus: 2 is "Local bus" and 1 is "Riser". With
            ' the riser, the project ends with two buses.
            Assert.Equal(ConnectorInterface.enNewBus.enNoError, L.NewBus(1, 2, "Riser", IdRiser))
            Assert.Equal(ConnectorInterface.enNewSystem.enNoError, L.NewSystem(IdBus, 1, "Lights", IdSys))
            L.UpdateBus(IdBus, "Local 1")
            L.UpdateSystem(IdSys, "Lights 1")
            Dim Collections As New List(Of BTCollection)
            L.ListCollection(IdSys, Collections)
            ' The first collection is renamed and the second is turned into an aux. The two must
            ' differ, so each change can be checked on its own.
            Dim IdCollection = Collections(0).ID_RT_Collection
            L.UpdateCollection(IdCollection, "Hall")
            Assert.Equal(ConnectorInterface.enUpdateAux.enNoError, L.UpdateAux(Collections(1).ID_RT_Collection, "Aux 1", 3))
            ' A group is found by its number together with its bus.
            Assert.Equal(ConnectorInterface.enUpdateGroup.enNoError, L.UpdateGroup(1, IdBus, "Zone 1", False))
            Assert.Equal(ConnectorInterface.enNewRoom.enNoError, L.NewRoom("Kitchen", 1, 0, IdRoom))
            ' Room type 2 and floor type 1 make ReadRoom give Name "Bedroom" and Floor "First
            ' floor", from the template's lookup tables.
            L.UpdateRoom(IdRoom, "Kitchen 2", 2, 1)
            Assert.Equal(ConnectorInterface.enNewBox.enNoError, L.NewBox("Box A", 3, IdRoom, IdBox))
            ' Nothing for the type and the room keeps them: the box's Name stays "Three module
            ' box" from type 3.
            Assert.Equal(ConnectorInterface.enUpdateBox.enNoError, L.UpdateBox(IdBox, "Box B", Nothing, Nothing))
            ' Box type 99 has no row in RT_BOX_TYPE, so NewBox answers enNodata.
            Assert.Equal(ConnectorInterface.enNewBox.enNodata, L.NewBox("Box C", 99, IdRoom, 0))

            Dim Bus As BTBus = Nothing, Sys As BTSystem = Nothing, Collection As BTCollection = Nothing, Group As BTGroup = Nothing
            Dim Room As Room = Nothing, Box As Box = Nothing
            L.ReadBus(IdBus, Bus) : L.ReadSystem(IdSys, Sys) : L.ReadCollection(IdCollection, Collection) : L.ReadGroup(1, IdBus, Group)
            L.ReadRoom(IdRoom, Room) : L.ReadBox(IdBox, Box)
            Assert.Equal({"Local 1", "Lights 1", "Hall", "Zone 1", "Kitchen 2", "Bedroom", "First floor", "Box B", "Three module box"},
                         {Bus.Desc, Sys.Desc, Collection.Desc, Group.Desc, Room.Desc, Room.Name, Room.Floor, Box.Desc, Box.Name})
            Assert.False(Group.Is_Light_zone)
            Dim Groups As New List(Of BTGroup), Buses As New List(Of BTBus), Rooms As New List(Of Room), Boxes As New List(Of Box)
            L.ListGroup(IdBus, Nothing, Groups) : L.ListBus(Buses) : L.ListRoom(Rooms) : L.ListBox(Boxes)
            ' Two groups come from the catalogue, and two buses from the local bus and the riser.
            Assert.Equal({2, 2, 1, 1}, {Groups.Count, Buses.Count, Rooms.Count, Boxes.Count})
            Using C As New SQLiteConnection("data source=" & IO.Path.Combine(P.Folder, L.BTInstallation.ID_Project & ".db"))
                C.Open()
                ' The aux change is stored in the project database in the working folder. Both
                ' DESCR and ID_AUX_SUBTYPE are read back in one string.
                Assert.Equal("Aux 1|3", CStr(New SQLiteCommand("SELECT DESCR || '|' || ID_AUX_SUBTYPE FROM RT_COLLECTION_OBJECTS WHERE ID_COLLECTION=" & Collections(1).ID_RT_Collection, C).ExecuteScalar()))
            End Using

            ' Deletes run from child to parent: box, room, system, then bus.
            Assert.Equal(ConnectorInterface.enDeleteBox.enNoError, L.DeleteBox(IdBox))
            Assert.Equal(ConnectorInterface.enDeleteRoom.enNoError, L.DeleteRoom(IdRoom))
            Assert.Equal(ConnectorInterface.enDeleteSystem.enNoError, L.DeleteSystem(IdSys))
            Assert.Equal(ConnectorInterface.enDeleteBus.enNoError, L.DeleteBus(IdBus))
            Rooms.Clear() : Boxes.Clear() : Buses.Clear()
            L.ListBus(Buses) : L.ListRoom(Rooms) : L.ListBox(Boxes)
            ' The riser survives, so one bus remains, while rooms and boxes are empty.
            Assert.Equal({1, 0, 0}, {Buses.Count, Rooms.Count, Boxes.Count})
        End Using
    End Sub

    <Fact>
    Public Sub DeletingARoomMovesItsKeyObjectsAndNotTheirDeviceToTheDefaultRoom()
        Using P As New Plant
            Dim IdSys, IdHall, IdBedroom, IdKitchen, Id As Integer
            Dim L = WithSystem(P, IdSys)
            L.NewRoom("Hall", 1, 0, IdHall)
            L.NewRoom("Bedroom", 2, 0, IdBedroom)
            L.NewRoom("Kitchen", 1, 0, IdKitchen)
            L.NewDevice(100, IdSys, IdBedroom, Nothing, Id)
            Dim D As BTDevice = Nothing
            L.ReadDeviceDetail(Id, D)
            ' Only the key object moves to the kitchen. The device itself stays in the bedroom.
            L.UpdateKeyObject(D.GetKeyObjects(0).ID_RT_Object, Nothing, IdKitchen, Nothing)
            Assert.Equal(ConnectorInterface.enDeleteRoom.enNoError, L.DeleteRoom(IdKitchen))
            L.ReadDeviceDetail(Id, D)
            ' Deleting the kitchen moves the key object to the hall, the first room made. The
            ' device's own room is still the bedroom.
            Assert.Equal({IdBedroom, IdHall}, {D.ID_RT_Room, D.GetKeyObjects(0).ID_RT_Room})
        End Using
    End Sub

    <Fact>
    Public Sub DeletingABusWithASystemIsSaved()
        Using P As New Plant
            Dim L = P.WithProject().Library
            Dim IdBus, IdSys As Integer
            L.NewBus(2, "Local", IdBus)
            L.NewSystem(IdBus, 1, "Lights", IdSys)
            ' The bus still has a system, and it is deleted anyway. The saved counts of "0|0" show
            ' that its system went with it.
            Assert.Equal(ConnectorInterface.enDeleteBus.enNoError, L.DeleteBus(IdBus))
            Dim Saved = IO.Path.Combine(P.Folder, "saved.db")
            Assert.Equal(ConnectorInterface.enCloseProject.enNoError, L.CloseProject(Saved))
            Using C As New SQLiteConnection("data source=" & Saved)
                C.Open()
                Assert.Equal("0|0", CStr(New SQLiteCommand("SELECT (SELECT COUNT(*) FROM RT_BUS) || '|' || (SELECT COUNT(*) FROM RT_SYSTEM)", C).ExecuteScalar()))
            End Using
        End Using
    End Sub

End Class
