Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager

Public Class AddressingTests

    ''' <summary>Devices in advanced mode with key object 5 in slots 1 and 2; it has a zone collection "3" of 8 points and the configurators AMB_AUT and ZONE_T that addressing presets.</summary>
    Private Const ZoneRows As String =
        "UPDATE AS_ITEM_CONFIG_MODE SET CONFIG_MODE=2;UPDATE EN_ITEM SET SLOTS=2;UPDATE AS_OBJECT_ITEM SET FIRST_SLOT=1;INSERT INTO AS_OBJECT_ITEM VALUES (10,5,NULL,0,0,2,1,0,0);" &
        "INSERT INTO EN_COLLECTION_TYPE VALUES (3,'3');INSERT INTO EN_COLLECTION VALUES (3,1,3,'Zones',NULL,'1');INSERT INTO AS_OBJECT_COLLECTION VALUES (5,3,1);" &
        "INSERT INTO RIF_MH_COLLECTION_OBJECTS VALUES (3,1,3,3,'3','1','Zone',8);" &
        "INSERT INTO AS_OBJECT_CONF VALUES (5,'AMB_AUT',10,3,3,1,0,'AMB_AUT','Room',7,'INT','0','0','9',0),(5,'ZONE_T',11,4,4,1,0,'ZONE_T','Point',8,'INT','0','0','99',0);"

    ''' <summary>
    ''' Reads the stored device again and returns each key object's ZONE_T value in key object
    ''' order. Single throws if a key object lacks ZONE_T or has it twice, and that fails the
    ''' calling test.
    ''' </summary>
    Private Shared Function Zones(ByVal L As ConnectorInterface, ByVal Id As Integer) As String()
        Dim D As BTDevice = Nothing
        L.ReadDeviceDetail(Id, D)
        Return D.GetKeyObjects.Select(Function(k) k.GetBTKConfs.Single(Function(c) c.Name = "ZONE_T").ConfValue).ToArray
    End Function

    ''' <summary>
    ''' AutomaticAddressing and SlotEnabling change how later NewDevice calls fill key objects. With
    ''' addressing off, both zones stay "0". Once it is on, the next device gets 1 and 2, and the
    ''' device after it continues at 3 and 4, so the numbering carries over from device to device.
    ''' </summary>
    <Fact>
    Public Sub AddressingAndSlotEnablingApplyToTheNextDevice()
        Using P As New Plant
            Dim IdSys, Id As Integer
            Dim L = WithSystem(P, IdSys, ZoneRows)
            Assert.Equal(ConnectorInterface.enAutomaticAddressing.enNoError, L.AutomaticAddressing(False, SystemEnum.enSystem.P500))
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            Assert.Equal({"0", "0"}, Zones(L, Id))
            Assert.Equal(ConnectorInterface.enAutomaticAddressing.enNoError, L.AutomaticAddressing(True, SystemEnum.enSystem.P500))
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            Assert.Equal({"1", "2"}, Zones(L, Id))

            Assert.Equal(ConnectorInterface.enSlotEnabling.enNoError, L.SlotEnabling(False, 1, 1))
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            Dim D As BTDevice = Nothing
            L.ReadDeviceDetail(Id, D)
            ' Slot and Enable are joined for each key object so that one ordered assertion checks
            ' both: after the SlotEnabling call, slot 1 is enabled and slot 2 is not.
            Assert.Equal({"1True", "2False"}, D.GetKeyObjects.Select(Function(k) k.Slot & CStr(k.Enable)))
            Assert.Equal({"3", "4"}, Zones(L, Id))
        End Using
    End Sub

    <Fact>
    Public Sub AddressingAppliesToAZoneCollectionNamedByItsConf()
        Using P As New Plant
            Dim IdSys, Id As Integer
            ' Both Replace patterns must match ZoneRows exactly. They give the collection the
            ' value 'Z' in EN_COLLECTION and in RIF_MH_COLLECTION_OBJECTS, and the zones must
            ' still come out as 1 and 2. If a pattern stops matching, Replace changes nothing and
            ' this case goes untested.
            Dim L = WithSystem(P, IdSys, ZoneRows.Replace("'Zones',NULL", "'Zones','Z'").Replace("3,3,'3'", "3,3,'Z'"))
            L.AutomaticAddressing(True, SystemEnum.enSystem.P500)
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            Assert.Equal({"1", "2"}, Zones(L, Id))
        End Using
    End Sub

End Class
