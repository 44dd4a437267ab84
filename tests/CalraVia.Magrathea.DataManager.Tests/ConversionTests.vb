Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager

Public Class ConversionTests

    ''' <summary>Item 10 with two slots, each fixed to key object 5, and a COMPLEX rule without condition, which places nothing.</summary>
    Private Const FixedRows As String = "UPDATE EN_ITEM SET SLOTS=2;UPDATE AS_OBJECT_ITEM SET FIRST_SLOT=1, CONDITION_TYPE='FIXED_KO';INSERT INTO AS_OBJECT_ITEM VALUES (10,5,NULL,'FIXED_KO',0,2,1,0,0),(10,5,NULL,'COMPLEX',0,1,0,0,0);"

    ''' <summary>
    ''' Runs one device through each conversion: the stored virtual device to advanced, advanced to
    ''' hidden, and advanced to advanced again. It then compares the read copy with the stored row.
    ''' FixedRows fixes key object 5 to slots 1 and 2, which is what the advanced result holds.
    ''' </summary>
    <Fact>
    Public Sub AVirtualDeviceConvertsToAdvancedAndComparesWithTheProject()
        Using P As New Plant
            Dim IdSys, Id As Integer
            Dim L = WithSystem(P, IdSys, FixedRows)
            L.NewDevice(100, IdSys, "1234", "Lamp", Nothing, Nothing, Id)
            Dim D As BTDevice = Nothing, Adv As BTDevice = Nothing, Hidden As BTDevice = Nothing
            L.ReadDeviceDetail(Id, D)
            Assert.Equal(ConnectorInterface.enEvaluateDeviceVirtToAdvConf.enNoError, L.EvaluateDeviceVirtToAdvConf(D, Adv))
            Assert.Equal({"1:5", "2:5"}, Adv.GetKeyObjects.Select(Function(k) k.Slot & ":" & k.ID_Object))
            Assert.Equal(ConnectorInterface.enEvaluateKeyObjectToHiddenConf.enNoError, L.EvaluateKeyObjectToHiddenConf(Adv, Hidden))
            Assert.Equal(2, Hidden.GetKeyObjects.Count)
            Dim Again As BTDevice = Nothing
            ' EvaluateDeviceAdvToAdvConf needs its input in AdvConf mode; once the mode is set
            ' back to PHYSICAL, the same call gives enDeviceNotInAdvConf. The user descriptions
            ' set here must survive slot by slot.
            Adv.ConfigMode = ConfigModeEnum.AdvConf
            Adv.GetKeyObjects(0).User_Descr = "Left" : Adv.GetKeyObjects(1).User_Descr = "Right"
            Assert.Equal(ConnectorInterface.enEvaluateDeviceAdvToAdvConf.enNoError, L.EvaluateDeviceAdvToAdvConf(Adv, Again))
            Assert.Equal({"1:5:Left", "2:5:Right"}, Again.GetKeyObjects.Select(Function(k) k.Slot & ":" & k.ID_Object & ":" & k.User_Descr))
            ' With the object of slot 2 removed, the free slot is filled again from the item's default condition for slot 2.
            Adv.KeyObjects.Remove(Adv.GetKeyObjects(1))
            Assert.Equal(ConnectorInterface.enEvaluateDeviceAdvToAdvConf.enNoError, L.EvaluateDeviceAdvToAdvConf(Adv, Again))
            ' Slot 1 keeps "Left", while the refilled slot 2 gets "Light" instead of the removed
            ' "Right".
            Assert.Equal({"1:5:Left", "2:5:Light"}, Again.GetKeyObjects.Select(Function(k) k.Slot & ":" & k.ID_Object & ":" & k.User_Descr))
            Adv.ConfigMode = ConfigModeEnum.PHYSICAL
            Assert.Equal(ConnectorInterface.enEvaluateDeviceAdvToAdvConf.enDeviceNotInAdvConf, L.EvaluateDeviceAdvToAdvConf(Adv, Hidden))

            ' D is still as it was read, so it matches. Setting ADDR to "7" gives a configurator
            ' mismatch. Once ConfigMode also differs, the result is enConfigurationTypeNoMatch, so
            ' the mode check takes precedence when both differ.
            Assert.Equal(ConnectorInterface.enDeviceCompare.enNoError, L.DeviceCompare(D, Id))
            D.GetBTConfs.Single(Function(c) c.Name = "ADDR").ConfValue = "7"
            Assert.Equal(ConnectorInterface.enDeviceCompare.enSomeConfiguratorNoMatch, L.DeviceCompare(D, Id))
            D.ConfigMode = ConfigModeEnum.AdvConf
            Assert.Equal(ConnectorInterface.enDeviceCompare.enConfigurationTypeNoMatch, L.DeviceCompare(D, Id))
        End Using
    End Sub

End Class
