Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager

Public Class CatalogueTests

    <Fact>
    Public Sub ReadsDevicesKeyObjectsAndLookups()
        Using P As New Plant
            Dim L = P.Library
            ' The SERVICE configurator for key object 5 is written to the catalogue file before
            ' Init loads it. The later Single on key object 5's configurators expects only MODE,
            ' so this row must not appear there.
            Run(P.Catalogue, "INSERT INTO AS_OBJECT_CONF VALUES (5,'SERVICE',12,2,2,0,0,'SERVICE','Service',1,'INT','0','0','9',0);")
            Assert.Equal(ConnectorInterface.enResultInit.enNoError, L.Init())

            Dim Device As CatalogueBTDevice = Nothing
            Assert.Equal(ConnectorInterface.enRetriveDeviceCatalogueDetail.enNoError, L.RetriveDeviceCatalogueDetail(100, Device))
            Assert.Equal({"Actuator", "Brand A", "Line A"}, {Device.Name, Device.Brand, Device.Line})
            Assert.Equal(4, Device.DefaultKeyobjects.Count)
            Dim Unique As Boolean
            Device = Nothing
            ' The overload that takes a code also reports through Unique; "F412" is expected to
            ' resolve to device 101.
            Assert.Equal(ConnectorInterface.enRetriveDeviceCatalogueDetail.enNoError, L.RetriveDeviceCatalogueDetail("F412", Device, Unique))
            Assert.Equal(101, Device.ID_Device)
            Dim Pictures As New List(Of String)
            Assert.Equal(ConnectorInterface.enRetriveDeviceCataloguePic.enNoError, L.RetriveDeviceCataloguePic(100, Pictures))
            Assert.Equal("f411.png", Pictures.Single)

            Dim Devices As New List(Of CatalogueBTDevice)
            Assert.Equal(ConnectorInterface.enRetriveListDevicesCatalogue.enNoError, L.ListDevicesCatalogue(Devices))
            Assert.Equal(2, Devices.Count)

            Dim KO As CatalogueKeyObject = Nothing
            Assert.Equal(ConnectorInterface.enRetriveKeyobjectCatalogueDetail.enNoError, L.RetriveKeyobjectCatalogueDetail(5, KO))
            Dim Conf = KO.GetBTKConfs.Single
            Assert.Equal("MODE", Conf.Name)
            ' The values come back in order, and the first one, "0", is flagged as the default.
            Assert.Equal({"0", "1"}, Conf.GetBTConfValues.Select(Function(v) v.ConfValue))
            Assert.True(Conf.GetBTConfValues(0).IsDefaultValue)

            Dim Brands As New List(Of Brand), Lines As New List(Of Line), Families As New List(Of CatalogueBTFamily), Icons As New List(Of BTIcon)
            L.ListBrand(Brands) : L.ListLine(Lines) : L.ListFamilies(Families) : L.ListIcon(Icons)
            Assert.Equal({"Brand A", "Line A", "Actuators", "lamp.png"}, {Brands.Single.Brand_Name, Lines.Single.Line_Name, Families.Single.Name, Icons.Single.Icon_File})
            Dim KOIcons As New List(Of BTIconKO)
            L.ListIconSubTypeForKeyObjectSubTypeForKeyObject(5, KOIcons)
            Assert.Equal("Lamp/2", KOIcons.Single.Desc & "/" & KOIcons.Single.SubType)

            ' ListBusCatalogue returns both buses, while ListBussesByDevice narrows to the single
            ' bus that device 100 supports, the local bus.
            Dim Buses As New List(Of CatalogueBTBus), DeviceBuses As New List(Of CatalogueBTBus)
            L.ListBusCatalogue(Buses)
            Assert.Equal(ConnectorInterface.enRetriveListBussesByDevice.enNoError, L.ListBussesByDevice(100, DeviceBuses))
            Assert.Equal(2, Buses.Count)
            Assert.Equal("Local bus", DeviceBuses.Single.Name)
            Dim Systems As New List(Of CatalogueBTSystem), KOSystems As New List(Of CatalogueBTSystem), BusSystems As New List(Of CatalogueBTSystem)
            ' For this catalogue there are two systems overall, key object 5 belongs only to
            ' system 1, and bus 2 allows only system 1.
            L.ListSystems(Systems) : L.ListSystemsByKeyo(5, KOSystems) : L.ListAllowedSystem4Bus(2, BusSystems)
            Assert.Equal({2, 1, 1}, {Systems.Count, KOSystems.Single.ID_System, BusSystems.Single.ID_System})

            ' Device 100 allows key object 5. Its virgin list yields 9, and virgin 9 maps back to
            ' 5, so here the two lookups mirror each other. The IDs are compared as strings so
            ' that one assertion covers all three.
            Dim Slots As New List(Of Integer), KOs As New List(Of CatalogueKeyObject), Virgin As New List(Of Integer), FromVirgin As New List(Of Integer)
            L.ListAllowedKeyObject4Device(100, Slots, KOs)
            L.ListAllowedVirginKeyObject4Device(100, New List(Of Integer), Virgin)
            L.ListAllowedKeyObject4VirginKeyO(9, FromVirgin)
            Assert.Equal({"5", "9", "5"}, {KOs.Single.ID_Object, CStr(Virgin.Single), CStr(FromVirgin.Single)})
        End Using
    End Sub

    ''' <summary>
    ''' An ID that is missing from the catalogue must give enNodata after Init, not enNoError with
    ''' an empty device.
    ''' </summary>
    <Fact>
    Public Sub AnUnknownDeviceIsNoData()
        Using P As New Plant
            P.Library.Init()
            Dim Device As CatalogueBTDevice = Nothing
            Assert.Equal(ConnectorInterface.enRetriveDeviceCatalogueDetail.enNodata, P.Library.RetriveDeviceCatalogueDetail(999, Device))
        End Using
    End Sub

End Class
