Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager
Imports System.Data.SQLite

Public Class DeviceTests

    <Fact>
    Public Sub DevicesAreAddedUpdatedListedMovedAndDeleted()
        Using P As New Plant
            Dim IdSys, IdRoom, IdBox, Id, Id2 As Integer
            Dim L = WithSystem(P, IdSys)
            L.NewRoom("Hall", 1, 0, IdRoom)
            ' IdRoom is overwritten with the Kitchen's ID. The box and the first device therefore
            ' sit in the Kitchen, and only that device is listed by room or by box.
            L.NewRoom("Kitchen", 1, 0, IdRoom)
            L.NewBox("Box A", 3, IdRoom, IdBox)
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNoError, L.NewDevice(100, IdSys, "A1", "Lamp", IdRoom, IdBox, Id))
            ' Three inserts succeed: one with full details, one with only the catalogue ID, and
            ' one with a system but no room or box. The unknown catalogue ID 999 gives enNodata
            ' and adds nothing, as the count of 3 shows.
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNoError, L.NewDevice(100, Id2))
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNoError, L.NewDevice(100, IdSys, Nothing, Nothing, Id2))
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNodata, L.NewDevice(999, Id2))

            Assert.Equal(ConnectorInterface.enRetriveUpdateDevice.enNoError, L.UpdateDevice(Id, "A2", "Lamp 2"))
            Dim D As BTDevice = Nothing
            Assert.Equal(ConnectorInterface.enReadDeviceDetail.enNoError, L.ReadDeviceDetail(Id, D))
            Assert.Equal({"A2", "Lamp 2", "F411"}, {D.AID, D.User_Desc, D.Code})
            Assert.Equal({IdSys, IdRoom, IdBox}, {D.ID_RT_System, D.ID_RT_Room, D.ID_RT_Box})
            Dim KO = D.GetKeyObjects(0)

            Dim List As New List(Of BTDevice)
            Assert.Equal(ConnectorInterface.enListDevice.enNoError, L.ListDevice(List))
            Assert.Equal(3, List.Count)
            ' The list still holds three devices from the previous call, yet it comes back empty,
            ' so each listing replaces the list's content rather than adding to it.
            L.ListDevice("F412", List)
            Assert.Empty(List)
            L.ListDeviceBykeyO(5, List)
            Assert.Equal(3, List.Count)
            L.ListDeviceByRoom(IdRoom, List)
            Assert.Equal(Id, List.Single.ID_RT_Device)
            L.ListDeviceByBox(IdBox, List)
            Assert.Equal(Id, List.Single.ID_RT_Device)

            ' The two overloads change separate fields. The first sets the description and the
            ' POSITION value "4", the second disables the object, and the read-back shows that the
            ' second call kept what the first wrote.
            Assert.Equal(ConnectorInterface.enUpdateKeyObject.enNoError, L.UpdateKeyObject(KO.ID_RT_Object, "Hall lamp", Nothing, "4"))
            Assert.Equal(ConnectorInterface.enUpdateKeyObject.enNoError, L.UpdateKeyObject(KO.ID_RT_Object, False))
            Dim Read As KeyObject = Nothing
            Assert.Equal(ConnectorInterface.enReadKeyObjectDetail.enNoError, L.ReadKeyObjectDetail(KO.ID_RT_Object, Read))
            Assert.Equal({"Hall lamp", "4", "False"}, {Read.User_Descr, Read.GetBTKConfs.Single(Function(c) c.Name = "POSITION").ConfValue, CStr(Read.Enable)})

            Dim IdBus2, IdSys2 As Integer
            Assert.Equal(ConnectorInterface.enNewBus.enNoError, L.NewBus(1, "Riser", IdBus2))
            Assert.Equal(ConnectorInterface.enNewSystem.enNoError, L.NewSystem(IdBus2, 2, "Audio", IdSys2))
            ' D is a snapshot taken before the move, so it is read again to see the new bus.
            Assert.Equal(ConnectorInterface.enRetriveMoveDeviceToBus.enNoError, L.MoveDeviceToBus(D, IdSys2))
            L.ReadDeviceDetail(Id, D)
            Assert.Equal(IdBus2, D.ID_RT_Bus)
            ' The key object lands in a system and collection of the destination bus.
            Dim MovedKO = D.GetKeyObjects(0)
            ' The system is looked up among the destination bus's systems, so Single fails if the
            ' key object's system belongs elsewhere. Its catalogue system is expected to be 1, and
            ' its collection must be one of that system's collections.
            Dim Sys = L.BTInstallation.GetBTBuss.Single(Function(b) b.ID_RT_Bus = IdBus2).GetBTSystems.Single(Function(s) s.ID_RT_System = MovedKO.ID_RT_System)
            Assert.Equal(1, CType(Sys, CatalogueBTSystem).ID_System)
            Assert.Contains(Sys.GetBTCollections, Function(c) c.ID_RT_Collection = MovedKO.ID_RT_Collection)

            Assert.Equal(ConnectorInterface.enDeleteDevice.enNoError, L.DeleteDevice(Id))
            Assert.Equal(ConnectorInterface.enReadDeviceDetail.enNodata, L.ReadDeviceDetail(Id, D))
            L.ListDevice(List)
            Assert.Equal(2, List.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Is_Interface together with an ADDR configurator of business type "BT_ID" and an empty value
    ''' makes UpdateDevice fail. The re-read description is the old one, so the description change
    ''' passed in the same call is not kept.
    ''' </summary>
    <Fact>
    Public Sub AFailedDeviceUpdateLeavesTheCachedDevice()
        Using P As New Plant
            Dim IdSys, Id As Integer
            Dim L = WithSystem(P, IdSys)
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            Dim D As BTDevice = Nothing
            L.ReadDeviceDetail(Id, D)
            Dim Before = D.User_Desc
            D.User_Desc = "Lamp 2"
            D.Is_Interface = True
            With D.GetBTConfs.Single(Function(c) c.Name = "ADDR")
                .ID_RT_Business_Type = "BT_ID"
                .ConfValue = ""
            End With
            Assert.Equal(ConnectorInterface.enRetriveUpdateDevice.enGenericError, L.UpdateDevice(D))
            L.ReadDeviceDetail(Id, D)
            Assert.Equal(Before, D.User_Desc)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedConfigModeLeavesNoTransactionOpen()
        Using P As New Plant
            Dim IdSys, Id, IdRoom As Integer
            Dim L = WithSystem(P, IdSys, "UPDATE AS_ITEM_CONFIG_MODE SET CONFIG_MODE=8;")
            ' Mode 8 is none of the modes that the insert handles, so it is refused after the device row is written.
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enDataInputError, L.NewDevice(100, IdSys, Nothing, Nothing, Id))
            ' The room added next is saved with the project.
            L.NewRoom("Hall", 1, 0, IdRoom)
            ' CloseProject with a path writes the project to that file, and the counts are read
            ' straight from the SQLite file. There is no device row and one room, so the refused
            ' insert left nothing behind while the later room was committed.
            Dim Saved = IO.Path.Combine(P.Folder, "saved.db")
            L.CloseProject(Saved)
            Using C As New SQLiteConnection("data source=" & Saved)
                C.Open()
                Assert.Equal("0|1", CStr(New SQLiteCommand("SELECT (SELECT COUNT(*) FROM RT_DEVICE) || '|' || (SELECT COUNT(*) FROM RT_COLLECTION_ROOM)", C).ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ADeviceOnTwoBussesTakesTheSystemOfTheBusInTheProject()
        Using P As New Plant
            Dim IdSys, Id As Integer
            ' Through the Audio system the device also supports the riser, which comes first in the catalogue but isn't in the project.
            Dim L = WithSystem(P, IdSys, "INSERT INTO AS_DEVICE_SYSTEM VALUES (100,2,1);")
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNoError, L.NewDevice(100, Id))
            Dim D As BTDevice = Nothing
            L.ReadDeviceDetail(Id, D)
            ' The key object lands in IdSys, the Lights system of the local bus, and not in a
            ' system of the riser.
            Assert.Equal(IdSys, D.GetKeyObjects(0).ID_RT_System)
        End Using
    End Sub

End Class
