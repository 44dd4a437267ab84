Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager

Public Class ExchangeTests

    ''' <summary>The plant as text: buses with systems and collections, devices with room, box, configurators and key objects.</summary>
    Private Shared Function Describe(ByVal L As ConnectorInterface) As String
        ' Builds a text snapshot of the whole plant in the order the installation and the flat
        ' plant list it. Tests compare two snapshots, so any field left out here is not checked by
        ' a round trip.
        Dim Text As New Text.StringBuilder
        For Each Bus In L.BTInstallation.GetBTBuss
            Text.AppendLine($"bus {Bus.Id_Bus} {Bus.Desc}")
            For Each Sys In Bus.GetBTSystems
                Text.AppendLine($" system {Sys.ID_System} {Sys.Desc}: " & String.Join(",", Sys.GetBTCollections.Select(Function(c) c.key_conf_collection & c.key_value_collection & " " & c.Desc)))
            Next
        Next
        Dim Rooms As New List(Of Room), Boxes As New List(Of Box)
        L.ListRoom(Rooms) : L.ListBox(Boxes)
        For Each D In L.BTFlatPlant
            ' Rooms and boxes are matched by ID. A device with no room or box gets Nothing, and ?.
            ' prints an empty field instead of throwing.
            Dim Room = Rooms.FirstOrDefault(Function(r) r.ID_RT_ROOM = D.ID_RT_Room), Box = Boxes.FirstOrDefault(Function(b) b.ID_RT_BOX = D.ID_RT_Box)
            Text.AppendLine($"device {D.Code} {D.AID} {D.User_Desc} {D.ConfigMode} in {Room?.Desc} {Box?.Name}: " &
                            String.Join(",", D.GetBTConfs.Select(Function(c) c.Name & "=" & c.ConfValue)) & " / " & String.Join(",", D.GetKeyObjects.Select(Function(k) $"{k.Name}@{k.Slot} {k.User_Descr} {k.Enable} " & String.Join(";", k.GetBTKConfs.Select(Function(c) c.Name & "=" & c.ConfValue)))))
        Next
        Return Text.ToString
    End Function

    ''' <summary>A project with a room, a box and two devices of two key objects on a local bus of type 3 (whose rooms the L3 file holds); Exported gets it described.</summary>
    Private Shared Function ExchangePlant(ByVal P As Plant, ByRef Exported As String) As ConnectorInterface
        Dim IdSys, IdRoom, IdBox, Id As Integer
        ' The extra rows make bus 2 of type 3, give item 10 two slots, and add a second
        ' AS_OBJECT_ITEM row for key object 5, so each device has two key objects.
        Dim L = WithSystem(P, IdSys, "INSERT INTO EN_BUS_TYPE VALUES (3,'Local');UPDATE EN_BUS SET ID_BUS_TYPE=3 WHERE ID_BUS=2;" &
                                     "UPDATE EN_ITEM SET SLOTS=2;UPDATE AS_OBJECT_ITEM SET FIRST_SLOT=1;INSERT INTO AS_OBJECT_ITEM VALUES (10,5,NULL,0,0,2,1,0,0);")
        L.NewRoom("Hall", 1, 0, IdRoom)
        ' IdRoom ends as the Kitchen's ID, so the first device and Box A sit in the Kitchen, and
        ' the second device has neither a room nor a box.
        L.NewRoom("Kitchen", 1, 1, IdRoom)
        L.NewBox("Box A", 3, IdRoom, IdBox)
        L.NewDevice(100, IdSys, "1234", "Lamp", IdRoom, IdBox, Id)
        L.NewDevice(100, IdSys, "1235", "Fan", Nothing, Nothing, Id)
        Dim D As BTDevice = Nothing
        L.ReadDeviceDetail(Id, D)
        ' The second device's second key object gets a description containing &. That character
        ' must pass through the XML of the exported file and come back intact for the snapshots to
        ' match.
        L.UpdateKeyObject(D.GetKeyObjects(1).ID_RT_Object, "Fan & light", Nothing, "3")
        Exported = Describe(L)
        Return L
    End Function

    ''' <summary>The file of level 2 holds the riser and the interface of the gateway to it, whose label has no value; its import (the last) leaves the riser with its system.</summary>
    <Fact>
    Public Sub APlantWithAGatewayToTheRiserExportsAndImportsItsLevel2()
        Using P As New Plant
            Dim IdSys, IdRiser, IdAudio, IdGw As Integer
            ' LABEL adds a text configurator with a NULL default to key object 74, the gateway's
            ' interface.
            Dim L = WithSystem(P, IdSys, GatewayTests.GatewayRows & "INSERT INTO AS_OBJECT_CONF VALUES (74,'LABEL',14,2,2,1,0,'LABEL','Label',2,'TEXT',NULL,'','',0);")
            L.NewBus(1, "Riser", IdRiser)
            L.NewSystem(IdRiser, 2, "Audio", IdAudio)
            L.NewDevice(101, IdSys, Nothing, Nothing, IdGw)
            Dim Gw As BTDevice = Nothing
            L.ReadDeviceDetail(IdGw, Gw)
            ' The interface is linked to the riser before export, which is the state the import is
            ' expected to restore.
            L.UpdateInterface(Gw.GetKeyObjects.Single.ID_RT_Object, IdRiser)
            Dim Mhz = IO.Path.Combine(P.Folder, "flat.mhz")
            Assert.Equal(ConnectorInterface.enExportMHZ.enNoError, L.ExportMHZ(Mhz))
            Assert.Equal(ConnectorInterface.enImportMHZ.enNoError, L.ImportMHZ(Mhz, Nothing))
            ' The riser line must be followed directly by its Audio system line, so the import
            ' left the system on the riser.
            Assert.Contains("bus 1 Riser" & Environment.NewLine & " system 2 Audio", Describe(L))
        End Using
    End Sub

    <Fact>
    Public Sub APlantExportedAndImportedInTheBackgroundAndInsertedIsEqual()
        Using P As New Plant
            Dim Exported As String = Nothing
            Dim L = ExchangePlant(P, Exported)
            Dim Done As New Threading.AutoResetEvent(False)
            Dim Results As New List(Of String)
            ' Each completion appends the action name and the result, then signals the
            ' AutoResetEvent. Every WaitOne consumes one signal, so each async call is waited for
            ' before the next one starts, and the 60-second limit fails the test instead of
            ' hanging it.
            AddHandler L.AsyncResult, Sub(Action, Result, Parameter)
                                          Results.Add(Action.ToString & Result)
                                          Done.Set()
                                      End Sub
            Dim Mhz = IO.Path.Combine(P.Folder, "flat.mhz")
            Assert.Equal(ConnectorInterface.enExportMHZAsync.enNoError, L.ExportMHZAsync(Mhz))
            Assert.True(Done.WaitOne(60000))
            Assert.Equal(ConnectorInterface.enImportMHZAsync.enNoError, L.ImportMHZAsync(Mhz))
            Assert.True(Done.WaitOne(60000))
            ' Importing the exported file over the same project must reproduce the snapshot taken
            ' before export.
            Assert.Equal(Exported, Describe(L))
            ' After switching to a new project named "Other", InsertMHZAsync brings in the same
            ' content, while the installation keeps the name "Other" rather than taking the file's
            ' name.
            L.NewProject("Other", "1", Guid.NewGuid)
            Assert.Equal(ConnectorInterface.enInsertMHZAsync.enNoError, L.InsertMHZAsync(Mhz))
            Assert.True(Done.WaitOne(60000))
            ' Result is True for all three, and the actions arrive in call order.
            Assert.Equal({"ExportMHZTrue", "ImportMHZTrue", "InsertMHZTrue"}, Results)
            Assert.Equal(Exported, Describe(L))
            Assert.Equal("Other", L.BTInstallation.Name)
        End Using
    End Sub

    <Fact>
    Public Sub TheCollectionsOfASystemWithObjectsComeWithTheirDescription()
        Using P As New Plant
            Dim IdSys, Id As Integer
            Dim L = WithSystem(P, IdSys)
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            L.UpdateCollection(L.BTFlatPlant.Single.GetKeyObjects(0).ID_RT_Collection, "Hall")
            ' SqlConnector opens the project database file directly, named by ID_Project with .db.
            ' Column 4 of the single row is expected to carry the description set through
            ' UpdateCollection.
            Dim Sql As New SqlConnector With {.PathLogging = P.Folder}
            Assert.True(Sql.OpenConnectionProject(IO.Path.Combine(P.Folder, L.BTInstallation.ID_Project & ".db")))
            Dim Data As System.Data.DataSet = Nothing
            Assert.True(Sql.GetCollectionComplexbySystem(IdSys, Data))
            Assert.Equal("Hall", CStr(Data.Tables(0).Rows.Cast(Of System.Data.DataRow).Single()(4)))
            Sql.CloseConnectionProject()
        End Using
    End Sub

    ''' <summary>On a local bus of type 3, the AUX collection's description goes to its AUX element, and the bus and system types to the item.</summary>
    <Fact>
    Public Sub AnAuxSystemIsExportedWithTheDescriptionOfItsCollection()
        Using P As New Plant
            Dim IdSys, Id As Integer
            Dim L = WithSystem(P, IdSys, "UPDATE EN_SYSTEM SET XML_KEY_SYSTEM='AUX' WHERE ID_SYSTEM=1;INSERT INTO EN_BUS_TYPE VALUES (3,'Local');UPDATE EN_BUS SET ID_BUS_TYPE=3 WHERE ID_BUS=2;")
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            Assert.Equal(ConnectorInterface.enUpdateAux.enNoError, L.UpdateAux(L.BTFlatPlant.Single.GetKeyObjects(0).ID_RT_Collection, "Aux 1", Nothing))
            Dim Mhz = IO.Path.Combine(P.Folder, "flat.mhz"), Out = IO.Path.Combine(P.Folder, "out")
            Assert.Equal(ConnectorInterface.enExportMHZ.enNoError, L.ExportMHZ(Mhz))
            ' The .mhz file is a zip; UnzipAll extracts its files, among them flat_L3.XML, into
            ' Out.
            CalraVia.Core.Utils.BTUtil.UnzipAll(Mhz, "", Out)
            Assert.Contains("<AUX_DESC>Aux 1</AUX_DESC>", IO.File.ReadAllText(IO.Path.Combine(Out, "flat_L3.XML")))
            Dim Item = XDocument.Load(IO.Path.Combine(Out, "flat_L3.XML")).Descendants("ITEM").Single
            ' ?.Value turns a missing element into Nothing, so the assertion reports a mismatch
            ' instead of throwing.
            Assert.Equal({"3", "3", "S_AUX"}, {Item.Element("BUS_TYPE")?.Value, Item.Element("BUS_LEVEL")?.Value, Item.Element("SYSTEM_TYPE")?.Value})
        End Using
    End Sub

    <Fact>
    Public Sub ABrokenMhzFileIsNotValidAndLeavesAnEmptyProject()
        Using P As New Plant
            Dim IdSys As Integer
            Dim L = WithSystem(P, IdSys)
            Dim Mhz = IO.Path.Combine(P.Folder, "broken.mhz")
            ' Plain text is not a zip, so the import reports enMHZNotValid. Afterwards the
            ' installation is named "No name" and has no devices, so the failed import still left
            ' the project emptied.
            IO.File.WriteAllText(Mhz, "not a zip file")
            Dim Project As Guid
            Assert.Equal(ConnectorInterface.enImportMHZ.enMHZNotValid, L.ImportMHZ(Mhz, Project))
            Assert.Equal({"No name", "0"}, {L.BTInstallation.Name, CStr(L.BTFlatPlant.Count)})
        End Using
    End Sub

End Class
