Imports System.Xml
Imports CyneVex

' MHZ import of the plant XML that the export (ConnectorInterface.ImportKeyObjectConfAndExport, .ExportRooms, .ExportBus,
' .ExportSystemsAndObjects, .ExportGroupsBoxesItems) writes: rooms, boxes, buses with their
' systems, collections and groups, and devices. Each maps the ids of the file to the new ones of the project
' (lcDict_ROOMS, lcDict_BOXES, lcDict_BUSES, lcDict_SYSTEMS, lcDict_COLLECTION, lcDict_ITEM, lcList_Id_OBJECT),
' which the key object steps (ConnectorInterface.ImportKeyObjects/.ImportKeyObjectConfAndExport) read.
Partial Public Class ConnectorInterface

    ''' <summary>The text of the child element Name, or "" when there is none.</summary>
    Private Shared Function ChildText(ByVal Node As XmlNode, ByVal Name As String) As String
        Dim Child As XmlNode = Node.SelectSingleNode(Name)
        Return If(Child Is Nothing, "", Child.InnerText)
    End Function

    Private Shared Function ChildNumber(ByVal Node As XmlNode, ByVal Name As String) As Integer?
        Dim Text As String = ChildText(Node, Name)
        If Text = "" Then Return Nothing
        Return CInt(Val(Text))
    End Function

    ''' <summary>Each ROOM becomes a new room of the project.</summary>
    Private Function ImportCOLLECTION_ROOMS(ByVal oNode As XmlNode, ByVal ProjectID As Guid) As Boolean
        Ins2Log("ImportCOLLECTION_ROOMS", "========= Start procedure =========")
        Try
            For Each Room As XmlNode In oNode.SelectNodes("ROOM")
                Dim NewID As Integer
                If ACTNewRoom(ChildText(Room, "ROOM_DESC"), ChildNumber(Room, "ROOM_TYPE"), ChildNumber(Room, "ROOM_FLOOR"), NewID) <> enNewRoom.enNoError Then Return False
                lcDict_ROOMS(CInt(ChildNumber(Room, "ID_ROOM"))) = NewID
            Next
            Return True
        Catch ex As Exception
            Ins2Log("ImportCOLLECTION_ROOMS", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>Each BOX becomes a new box of the project, in its imported room (else the default room).</summary>
    Private Function ImportCOLLECTION_BOXES(ByVal oNode As XmlNode, ByVal ProjectID As Guid) As Boolean
        Ins2Log("ImportCOLLECTION_BOXES", "========= Start procedure =========")
        Try
            For Each Box As XmlNode In oNode.SelectNodes("BOX")
                Dim NewID As Integer
                If ACTNewBox(ChildText(Box, "BOX_DESC"), ChildNumber(Box, "BOX_TYPE"), MapID(lcDict_ROOMS, ChildNumber(Box, "ID_ROOM")), NewID) <> enNewBox.enNoError Then Return False
                lcDict_BOXES(CInt(ChildNumber(Box, "ID_BOX"))) = NewID
            Next
            Return True
        Catch ex As Exception
            Ins2Log("ImportCOLLECTION_BOXES", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>The new id of an id of the file, or Nothing when the file gives none or it was not imported.</summary>
    Private Shared Function MapID(ByVal Map As IDictionary(Of Integer, Integer), ByVal OldID As Integer?) As Integer?
        If OldID.HasValue AndAlso Map.ContainsKey(OldID.Value) Then Return Map(OldID.Value)
        Return Nothing
    End Function

    ''' <summary>
    ''' Each BUS becomes a new bus of its type and level, each SYSTEM a new system of the catalogue system whose
    ''' XML key the SYSTEM_TYPE names; the collections and groups that the new system takes from the catalogue get
    ''' the descriptions of the file.
    ''' </summary>
    Private Function ImportAPARTMENT_FUNCTIONS(ByVal oNode As XmlNode, ByVal Level As Integer) As Boolean
        Ins2Log("ImportAPARTMENT_FUNCTIONS", "========= Start procedure =========")
        Try
            lcDict_COLLECTION = New Dictionary(Of Integer, Integer)
            For Each BusNode As XmlNode In oNode.SelectNodes("BUS")
                Dim IdBus As Integer
                If ACTNewBus(CInt(ChildNumber(BusNode, "BUS_TYPE")), CInt(ChildNumber(BusNode, "BUS_LEVEL")), ChildText(BusNode, "BUS_DESC"), IdBus) <> enNewBus.enNoError Then Return False
                lcDict_BUSES(CInt(ChildNumber(BusNode, "ID_BUS"))) = IdBus
                For Each SystemNode As XmlNode In BusNode.SelectNodes("SYSTEM")
                    Dim Key As String = Mid(ChildText(SystemNode, "SYSTEM_TYPE"), 3)
                    If Key.ToUpper = lccTEMP_CTRL Then Key = "TERMO"
                    Dim Catalogue = lcDT_EN_SYSTEM.AsEnumerable.FirstOrDefault(Function(r) Not IsDBNull(r("XML_KEY_SYSTEM")) AndAlso CStr(r("XML_KEY_SYSTEM")).ToUpper = Key.ToUpper)
                    If Catalogue Is Nothing Then Return False
                    Dim IdSys As Integer
                    If ACTNewSystem(IdBus, CInt(Catalogue("ID_SYSTEM")), ChildText(SystemNode, "SYSTEM_DESC"), IdSys) <> enNewSystem.enNoError Then Return False
                    lcDict_SYSTEMS(CInt(ChildNumber(SystemNode, "ID_SYSTEM"))) = IdSys
                    Dim Sys = (From B In lcCacheBTInstallation.GetBTBuss From S In B.GetBTSystems Where S.ID_RT_System = IdSys Select S).Single
                    For Each CollectionNode As XmlNode In SystemNode.SelectNodes("COLLECTION_OBJECTS")
                        For Each Collection In Sys.GetBTCollections.Where(Function(c) CStr(c.Collection_type) = ChildText(CollectionNode, "COLLECTION_TYPE") AndAlso
                                                                               c.key_conf_collection = ChildText(CollectionNode, "KEY_CONF_COLLECTION") AndAlso
                                                                               c.key_value_collection = ChildText(CollectionNode, "KEY_VALUE_COLLECTION")).Take(1)
                            lcDict_COLLECTION(CInt(ChildNumber(CollectionNode, "ID_COLLECTION"))) = Collection.ID_RT_Collection
                            If ACTUpdateCollection(Collection.ID_RT_Collection, ChildText(CollectionNode, "COLLECTION_OBJECTS_DESC")) <> enUpdateCollection.enNoError Then Return False
                        Next
                    Next
                    For Each GroupNode As XmlNode In SystemNode.SelectNodes("COLLECTION_GROUP/GROUP")
                        If ACTUpdateGroup(CInt(ChildNumber(GroupNode, "ID_GROUP")), IdBus, ChildText(GroupNode, "GROUP_DESC"), ChildText(GroupNode, "IS_ZONE_LIGHT") = "1") <> enUpdateGroup.enNoError Then Return False
                    Next
                Next
            Next
            Return True
        Catch ex As Exception
            Ins2Log("ImportAPARTMENT_FUNCTIONS", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each ITEM becomes a new device of the catalogue device of its code, on its imported bus, in its imported
    ''' room and box, with its AID, description, configuration mode and configurator values; its SINGLE_OBJECTs
    ''' map, in order, to the key objects of the new device.
    ''' </summary>
    Private Function ImportAPARTMENT_PHY(ByVal oNode As XmlNode) As Boolean
        Ins2Log("ImportAPARTMENT_PHY", "========= Start procedure =========")
        Try
            For Each Item As XmlNode In oNode.SelectNodes("COLLECTION_ITEMS/ITEM")
                Dim Code As String = ChildText(Item, "ITEM_CODE")
                Dim Catalogue = lcDT_EN_DEVICE.AsEnumerable.FirstOrDefault(Function(r) Not IsDBNull(r("CODE")) AndAlso CStr(r("CODE")) = Code)
                If Catalogue Is Nothing Then Return False
                Dim IdBus As Integer? = MapID(lcDict_BUSES, ChildNumber(Item, "ID_BUS"))
                Dim IdSys As Integer? = (From B In lcCacheBTInstallation.GetBTBuss Where IdBus.HasValue AndAlso B.ID_RT_Bus = IdBus.Value
                                        From S In B.GetBTSystems Select CType(S.ID_RT_System, Integer?)).FirstOrDefault
                Dim Mode As Integer? = ChildNumber(Item, "DIAGNOSTIC/VIRTUAL_CONF")
                Dim NewID As Integer
                Dim Result As enRetriveNewDevice = ACTNewDeviceAction(CInt(Catalogue("ID_DEVICE")), IdSys, ChildText(Item, "AID"), ChildText(Item, "ITEM_USER_DESC"),
                                                                      MapID(lcDict_ROOMS, ChildNumber(Item, "ID_ROOM")), MapID(lcDict_BOXES, ChildNumber(Item, "ID_BOX")), NewID,
                                                                      If(Mode.HasValue, CType(Mode.Value, ConfigModeEnum?), Nothing), False)
                If Result <> enRetriveNewDevice.enNoError Then Return False
                lcDict_ITEM(CInt(ChildNumber(Item, "ID_ITEM"))) = NewID
                Dim Device = lcCacheBtDevice.Single(Function(d) d.ID_RT_Device = NewID)
                For Each ConfNode As XmlNode In Item.SelectNodes("CONF_ITEM")
                    For Each Conf In Device.GetBTConfs.Where(Function(c) c.Name = ChildText(ConfNode, "ITEM_CONF"))
                        Conf.ConfValue = ChildText(ConfNode, "ITEM_VALUE")
                    Next
                Next
                Dim KOs = Device.GetKeyObjects
                Dim Index As Integer = 0
                For Each ObjectNode As XmlNode In Item.SelectNodes("OBJECT_REF_LIST/SINGLE_OBJECT")
                    If Index >= KOs.Count Then Exit For
                    Dim RTObject As New cRT_OBJECT
                    RTObject.ID_OBJECT = CInt(ChildNumber(ObjectNode, "ID_OBJECT"))
                    RTObject.ID_RT_OBJECT = KOs(Index).ID_RT_Object
                    RTObject.SLOT = KOs(Index).Slot
                    lcList_Id_OBJECT.Add(RTObject)
                    Index += 1
                Next
            Next
            Return True
        Catch ex As Exception
            Ins2Log("ImportAPARTMENT_PHY", ex.ToString)
            Return False
        End Try
    End Function

End Class
