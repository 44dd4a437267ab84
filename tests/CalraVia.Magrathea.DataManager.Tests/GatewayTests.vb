Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager

Public Class GatewayTests

    ''' <summary>Gateway F412 (item 11) with interface key object 74, which may link the local bus (in) to the riser (out); the audio system on the riser.</summary>
    Friend Const GatewayRows As String =
        "UPDATE EN_DEVICE SET ID_ITEM=11 WHERE ID_DEVICE=101;INSERT INTO EN_ITEM VALUES (11,1);INSERT INTO AS_ITEM_CONFIG_MODE VALUES (11,1);" &
        "INSERT INTO EN_KEY_OBJECT (KEY_OBJECT,ID_EN,ID_KEY_OBJECT,DESCR,ID_FAMILY,SLOTS,VISIBLE,ID_MOD_OBJ,KO_CPL_SLOT,IS_INTERFACE,ID_ITEM,IDVAL) VALUES (74,74,74,'Interface',1,1,1,1,1,1,74,74);INSERT INTO AS_OBJECT_ITEM VALUES (11,74,NULL,0,0,1,1,0,0);" &
        "INSERT INTO AS_OBJECT_SYSTEM VALUES (74,1);INSERT INTO AS_OBJECT_COLLECTION VALUES (74,1,1);INSERT INTO AS_BUS_INTERFACE VALUES (74,74,2,1);" &
        "INSERT INTO AS_OBJECT_CONF VALUES (74,'POSITION',8,1,1,1,0,'POSITION','Position',2,'INT','0','0','99',0);" &
        "INSERT INTO AS_ITEM_CONF VALUES (11,'I3',12,1,1,'I3','I3',2,'INT','1','0','9',0),(11,'I4',13,2,1,'I4','I4',2,'INT','2','0','9',0);"

    <Fact>
    Public Sub AGatewayLinksTheLocalBusToTheRiser()
        Using P As New Plant
            Dim IdSys, IdGw, IdDev, IdRiser, IdAudio As Integer
            Dim L = WithSystem(P, IdSys, GatewayRows)
            Assert.Equal(ConnectorInterface.enNewBus.enNoError, L.NewBus(1, "Riser", IdRiser))
            Assert.Equal(ConnectorInterface.enNewSystem.enNoError, L.NewSystem(IdRiser, 2, "Audio", IdAudio))
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNoError, L.NewDevice(101, IdSys, Nothing, Nothing, IdGw))
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNoError, L.NewDevice(100, IdSys, Nothing, Nothing, IdDev))
            Dim Gw As BTDevice = Nothing
            L.ReadDeviceDetail(IdGw, Gw)
            Dim Interface_KO = Gw.GetKeyObjects.Single.ID_RT_Object

            Dim Out As New List(Of BTBus)
            ' Before any link exists, the AS_BUS_INTERFACE row makes the riser the only bus
            ' offered as output for the interface key object.
            Assert.Equal(ConnectorInterface.enListBusOutByInterface.enNoError, L.ListBusOutByInterface(Interface_KO, Out))
            Assert.Equal(IdRiser, Out.Single.ID_RT_Bus)
            ' The link is checked from the riser's side: ReadBus returns the address recorded on
            ' the bus that the interface now leads to.
            Assert.Equal(ConnectorInterface.enUpdateInterface.enNoError, L.UpdateInterface(Interface_KO, IdRiser))
            Dim Bus As BTBus = Nothing
            L.ReadBus(IdRiser, Bus)
            Assert.Equal("#4#12", Bus.Interface_Address)

            Dim Devices As New List(Of BTDevice), Buses As New List(Of BTBus), Logic As New List(Of BTBusLogic)
            ' Both devices on the gateway's bus are listed, the gateway first, in insert order;
            ' Equal compares the sequences in order.
            Assert.Equal(ConnectorInterface.enListDeviceByGateway.enNoError, L.ListDeviceByGateway(IdGw, Devices))
            Assert.Equal({IdGw, IdDev}, Devices.Select(Function(d) d.ID_RT_Device))
            ' The Buses list is reused, and each call fills it afresh with the gateway's bus and
            ' then the riser. Listing from bus 99, which is not in the project, gives enNodata.
            Assert.Equal(ConnectorInterface.enListBusByGateway.enNoError, L.ListBusByGateway(IdGw, Buses))
            Assert.Equal({Gw.ID_RT_Bus, IdRiser}, Buses.Select(Function(b) b.ID_RT_Bus))
            Assert.Equal(ConnectorInterface.enListBusByBus.enNoError, L.ListBusByBus(New List(Of Integer) From {74}, Gw.ID_RT_Bus, Buses))
            Assert.Equal({Gw.ID_RT_Bus, IdRiser}, Buses.Select(Function(b) b.ID_RT_Bus))
            Assert.Equal(ConnectorInterface.enListBusByBus.enNodata, L.ListBusByBus(New List(Of Integer) From {74}, 99, Buses))
            ' The mapping takes runtime key object IDs, here the interface object, whereas
            ' ListBusByBus takes the catalogue key object 74.
            Assert.Equal(ConnectorInterface.enMapLogicbusByKeyoInterface.enNoError, L.MapLogicbusByKeyoInterface(New List(Of Integer) From {Interface_KO}, Logic))
            Assert.Equal({Gw.ID_RT_Bus, IdRiser}, Logic.Select(Function(b) b.Id_RT_Bus))
        End Using
    End Sub

    <Fact>
    Public Sub GatewaysLinkingTheLocalBusAndTheRiserBothWaysListBothBuses()
        Using P As New Plant
            Dim IdSys, IdGw, IdRiser, IdAudio, IdGw2 As Integer
            ' The extra rows add the reverse interface from bus 1 to bus 2, and let device 101 and
            ' key object 74 into system 2 with collection 4, so a second gateway can sit on the
            ' riser's Audio system.
            Dim L = WithSystem(P, IdSys, GatewayRows & "INSERT INTO AS_BUS_INTERFACE VALUES (74,74,1,2);INSERT INTO AS_DEVICE_SYSTEM VALUES (101,2,1);INSERT INTO AS_OBJECT_SYSTEM VALUES (74,2);INSERT INTO EN_COLLECTION VALUES (4,2,1,'Audio','A','1');INSERT INTO AS_OBJECT_COLLECTION VALUES (74,4,1);INSERT INTO AS_GROUP_MAX_DEVICE VALUES (2,1,99);INSERT INTO RIF_MH_COLLECTION_OBJECTS VALUES (4,2,1,1,'A','1','Audio',0);")
            L.NewBus(1, "Riser", IdRiser)
            L.NewSystem(IdRiser, 2, "Audio", IdAudio)
            L.NewDevice(101, IdSys, Nothing, Nothing, IdGw)
            ' The second gateway is placed on the riser's Audio system and then linked back to the
            ' local bus, so the two gateways join the same pair of buses from both ends.
            Assert.Equal(ConnectorInterface.enRetriveNewDevice.enNoError, L.NewDevice(101, IdAudio, Nothing, Nothing, IdGw2))
            Dim Gw As BTDevice = Nothing, Gw2 As BTDevice = Nothing
            L.ReadDeviceDetail(IdGw, Gw)
            L.ReadDeviceDetail(IdGw2, Gw2)
            Assert.Equal(ConnectorInterface.enUpdateInterface.enNoError, L.UpdateInterface(Gw.GetKeyObjects.Single.ID_RT_Object, IdRiser))
            Assert.Equal(ConnectorInterface.enUpdateInterface.enNoError, L.UpdateInterface(Gw2.GetKeyObjects.Single.ID_RT_Object, Gw.ID_RT_Bus))

            Dim Devices As New List(Of BTDevice)
            Assert.Equal(ConnectorInterface.enListDeviceByGateway.enNoError, L.ListDeviceByGateway(IdGw, Devices))
            ' Listing from the first gateway returns both gateways in insert order.
            Assert.Equal({IdGw, IdGw2}, Devices.Select(Function(d) d.ID_RT_Device))
        End Using
    End Sub

    <Fact>
    Public Sub AGatewayWithoutI3AndI4KeepsItsOutputBus()
        Using P As New Plant
            Dim IdSys, IdGw, IdRiser As Integer
            ' Deleting item 11's AS_ITEM_CONF rows removes I3 and I4 from the gateway.
            Dim L = WithSystem(P, IdSys, GatewayRows & "DELETE FROM AS_ITEM_CONF WHERE ID_ITEM=11;")
            L.NewBus(1, "Riser", IdRiser)
            L.NewDevice(101, IdSys, Nothing, Nothing, IdGw)
            Dim Gw As BTDevice = Nothing
            L.ReadDeviceDetail(IdGw, Gw)
            ' Without I3 and I4 the link is refused with enBusConnectionNotValid. The re-read
            ' device still has ID_RT_Bus_Out 0, so the refusal left no output bus set.
            Assert.Equal(ConnectorInterface.enUpdateInterface.enBusConnectionNotValid, L.UpdateInterface(Gw.GetKeyObjects.Single.ID_RT_Object, IdRiser))
            L.ReadDeviceDetail(IdGw, Gw)
            Assert.Equal(0, Gw.ID_RT_Bus_Out)
        End Using
    End Sub

End Class
