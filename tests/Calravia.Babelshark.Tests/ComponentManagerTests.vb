Imports System.IO
Imports System.Xml
Imports CalraVia.GUIMasterComponent
Imports Xunit

''' <summary>
''' The pane's calls, as the GUIMaster makes them. CURRENTCONTEXT and CHANGELANGUAGE end by handing
''' their result to the WPF view, which does not run here: what they do before it is checked.
''' </summary>
Public Class ComponentManagerTests

    <Fact>
    Public Sub InitListsTheDevicesAndConfiguratorsOfThePlant()
        Using P As New Pane
            ' INIT with the shipped configuration builds the rows from the plant the Pane made.
            Assert.Equal(IncomingCallResult.Success, P.Init())
            ' One row for each key object of the actuator.
            Assert.Equal(4, P.Sources.Count)
            Dim Device = P.Sources(0)
            ' Row 0 is key object 5 of device 100. Its MODE configurator shows "0", and
            ' ControlledGroup shows 5.
            Assert.Equal({"Light", "Actuator", "Local", "Lights", "1 Kitchen Ground floor", "5", "0"},
                         {Device.DeviceName, Device.DeviceDescription, Device.Bus, Device.System, Device.Room, CStr(Device.ControlledGroup), Device.KConf("MODE")})
            Assert.Equal({"MODE", "POSITION"}, CType(P.Field("lcListConfigurator"), List(Of cItem)).Select(Function(i) i.Value))

            ' A configuration folder without the filter file stops INIT with its own code.
            Dim Value As Object = Nothing
            ' Config(Nothing) copies the shipped files without the filter file. INIT then answers
            ' Error, with the reason in Value.
            Assert.Equal(IncomingCallResult.Error, P.Init(P.Config(Nothing), Value))
            Assert.Equal(ComponentManager.RetValueError.BabelSharkFilterFileNotFound, Value)
        End Using
    End Sub

    <Fact>
    Public Sub CurrentContextLinksTheDevicesOfTheAllowedKeyObjectsToTheirPages()
        Using P As New Pane
            P.Init()
            ' The configurator list is cleared first, so the last assertion proves CURRENTCONTEXT
            ' rebuilt it.
            P.Field("lcListConfigurator") = Nothing
            P.Call_("CURRENTCONTEXT", Pane.Context(1, 1), Nothing)
            ' Page 1 allows key object 5, page 2 another one.
            Assert.Equal(2, CType(P.Field("lcFilters"), List(Of cFilters)).Count)
            ' Each row gets exactly one page context, with ID 1 and CID 1.
            Assert.All(P.Sources, Sub(Device) Assert.Equal({1, 1}, {Device.PagesContext.Single.ID, Device.PagesContext.Single.CID}))
            ' The configurators of the rows of the page, the list the view then shows.
            Assert.Equal({"MODE", "POSITION"}, CType(P.Field("lcListConfigurator"), List(Of cItem)).Select(Function(i) i.Value))
        End Using
    End Sub

    <Fact>
    Public Sub ADuplicateFilterAddsACopyOfEachDeviceAndOfItsGroupRow()
        Using P As New Pane
            ' The filter gives key object 5 a duplicate with two keyconfs, SCE_BUTT_1 and
            ' SCE_BUTT_2.
            P.Init(P.Config(Function(Filter) Filter.Replace("<ko val=""5""/>", "<ko val=""5""><duplicate><keyconf>SCE_BUTT_1</keyconf><keyconf>SCE_BUTT_2</keyconf></duplicate></ko>")))
            P.Call_("CURRENTCONTEXT", Pane.Context(1, 1), Nothing)
            ' 8 rows are the 4 originals plus one copy of each.
            Assert.Equal(8, P.Sources.Count)
            Dim Copy = P.Sources(7)
            Dim Device = P.Sources.Single(Function(d) d.GUID = Copy.ParentGUID)
            ' The original takes the first keyconf and its copy the second. The copy keeps the
            ' device name.
            Assert.Equal({"SCE_BUTT_1", "SCE_BUTT_2", "Light"}, {Device.KeyConfDuplicate, Copy.KeyConfDuplicate, Copy.DeviceName})
            Assert.Equal(1, Copy.PagesContext.Single.ID)
            Dim Groups = CType(P.Field("lcListDeviceSourcebyGroup"), List(Of cDeviceSource))
            ' The group list is doubled the same way. Each copy's group row points back to the
            ' same parent as the copy.
            Assert.Equal(8, Groups.Count)
            Assert.Equal(Copy.ParentGUID, Groups.Single(Function(g) g.GUID = Copy.GUID).ParentGUID)
        End Using
    End Sub

    <Fact>
    Public Sub DragPositionAddsTheDeviceAsAnItemOfThePage()
        Using P As New Pane
            P.Init()
            Dim Project As New XmlDocument
            ' The project starts with one empty page, id 1 and cid 1, so the item added is the
            ' only one.
            Project.LoadXml("<configuratore><gui><page><id>1</id><cid>1</cid></page></gui></configuratore>")
            P.Component.SetProjectXml(Me, Project, Nothing, Nothing)
            Dim Device = P.Sources(0)
            ' PageId -1, Square 4 and LastItemID 41 describe the drop. The new item's itemID
            ' becomes 42, one past LastItemID.
            Dim Parameters = Pane.Context(1, 1, "PageId", -1, "Square", 4, "LastItemID", 41)
            Parameters("RowId") = Device.GUID
            Dim Value As Object = Nothing
            Assert.Equal(IncomingCallResult.Success, P.Call_("DRAGPOSITION", Parameters, Value))
            Assert.Equal(ComponentManager.RetValueError.Noerror, Value)

            ' The drop raises a single event, carrying the changed project and the paths that were
            ' modified.
            Dim Changed = P.Events.Single
            Dim Item = CType(Changed("projectXml"), XmlDocument).SelectSingleNode("configuratore/gui/page[id=1 and cid=1]/item[cid=10]")
            Assert.Equal({"42", "4", Device.DeviceName, "1"},
                         {Item("itemID").InnerText, Item("square").InnerText, Item("name").InnerText, Item("enabled").InnerText})
            Assert.Equal({"configuratore/gui/page[id=1 and cid=1]/item[cid=10]"}, CType(Changed("modifiedPaths"), List(Of String)))
        End Using
    End Sub

    <Fact>
    Public Sub ADropWritesTheDevicesConfiguratorValuesIntoTheItem()
        ' Key object 5 also has the automation address A 2, PL 5.
        Using P As New Pane("INSERT INTO AS_OBJECT_CONF VALUES (5,'A',9,3,1,1,0,'A','A',1,'INT','2','0','9',0),(5,'PL',10,3,1,1,0,'PL','PL',1,'INT','5','0','15',0);")
            ' The item takes PL's value (matchtype 1) and the address made from A and PL (matchtype 2).
            Dim Folder = P.Config(Function(Filter) Filter)
            ' The convert file maps PL to enabled (matchtype 1) and A with PL to address
            ' (matchtype 2). The template gets an empty address node to be filled.
            Dim Convert = Path.Combine(Folder, "babelshark_convert.xml")
            File.WriteAllText(Convert, File.ReadAllText(Convert).Replace("</conf>",
                "</conf><conf><matchtype>1</matchtype><conf>PL</conf><key_conf>enabled</key_conf></conf>" &
                "<conf><matchtype>2</matchtype><conf type=""autom_act"">AB;PL</conf><key_conf>address</key_conf></conf>"))
            Dim Template = Path.Combine(Folder, "project_template.xml")
            File.WriteAllText(Template, File.ReadAllText(Template).Replace("<enabled>0</enabled>", "<enabled>0</enabled><address/>"))
            P.Init(Folder)
            Dim Project As New XmlDocument
            Project.LoadXml("<configuratore><gui><page><id>1</id><cid>1</cid></page></gui></configuratore>")
            P.Component.SetProjectXml(Me, Project, Nothing, Nothing)
            Dim Parameters = Pane.Context(1, 1, "PageId", -1, "Square", 4, "LastItemID", 41)
            Parameters("RowId") = P.Sources(0).GUID
            Assert.Equal(IncomingCallResult.Success, P.Call_("DRAGPOSITION", Parameters, Nothing))
            Dim Item = CType(P.Events.Single()("projectXml"), XmlDocument).SelectSingleNode("configuratore/gui/page[id=1 and cid=1]/item[cid=10]")
            ' PL's default is 5, so enabled is "5". A's default 2 followed by PL's 5 makes the
            ' address "25".
            Assert.Equal({"5", "25"}, {Item("enabled").InnerText, Item("address").InnerText})
        End Using
    End Sub

    <Fact>
    Public Sub ADropThatNoTemplateFitsFailsAndLeavesTheProject()
        Using P As New Pane
            P.Init()
            Dim Project As New XmlDocument
            ' Page id 2 is what no template fits. The drop fails before any item is written.
            Project.LoadXml("<configuratore><gui><page><id>2</id><cid>1</cid></page></gui></configuratore>")
            P.Component.SetProjectXml(Me, Project, Nothing, Nothing)
            Dim Parameters = Pane.Context(2, 1, "PageId", -1, "Square", 4, "LastItemID", 41)
            Parameters("RowId") = P.Sources(0).GUID
            Dim Value As Object = Nothing
            Assert.Equal(IncomingCallResult.Failed, P.Call_("DRAGPOSITION", Parameters, Value))
            Assert.Equal(ComponentManager.RetValueError.ErrorDuringDragPosition, Value)
            Assert.Empty(P.Events)
            ' The failed drop raises no event and adds no item anywhere in the project.
            Assert.Null(Project.SelectSingleNode("//item"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeLanguageLoadsTheTextsAndDisposeStopsTheContextCalls()
        Using P As New Pane
            P.Init()
            ' CHANGELANGUAGE with "en" loads the English texts, so a header key such as
            ' ColRoom.Header reads "Room".
            P.Call_("CHANGELANGUAGE", New Dictionary(Of String, Object) From {{"langCode", "en"}}, Nothing)
            Dim Texts = CType(P.Field("lcLocalize"), Localize)
            Assert.Equal({"en", "Room"}, {Texts.Language, Texts.GetString("ColRoom.Header")})

            Dim Value As Object = Nothing
            ' After DISPOSE, CURRENTCONTEXT still answers Success. But it leaves Value Nothing and
            ' links no page to any row.
            Assert.Equal(IncomingCallResult.Success, P.Call_("DISPOSE", New Dictionary(Of String, Object), Value))
            Assert.Equal(IncomingCallResult.Success, P.Call_("CURRENTCONTEXT", Pane.Context(1, 1), Value))
            Assert.Null(Value)
            Assert.Empty(P.Sources(0).PagesContext)
        End Using
    End Sub

End Class
