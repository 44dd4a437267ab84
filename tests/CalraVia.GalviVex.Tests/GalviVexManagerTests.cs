/*
 * Drives the GalviVex parameter editor as its host would, against a configuration with three
 * nodes. The first is a static property page with typed, ranged, computed, regex-checked and
 * plugin parameters; the second is a grid of zone items whose added rows get nodes from a
 * template; the third is a grid with tab pages. The constructor gives each test a fresh folder,
 * editor, form and project, and Dispose tears them down. The editor's events are recorded in
 * _events; the handler redraws after each project change and answers RidRequired with ids counting
 * up from 2000. Helpers walk the WinForms control tree to find the grids, buttons and tree nodes
 * the tests act on.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Logging;
using CalraVia.GalviVex;
using CalraVia.GUI.Template.v2;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;
using Xunit;

namespace CalraVia.GalviVex.Tests
{
    // The editor as SDC drives it: created from its item's configuration, Init, the project handed in,
    // nodes shown on NodeClicked, events out through SdcEvent.
    public class GalviVexManagerTests : IDisposable
    {
        /// <summary>
        /// Worked numbers with speed 7 and level 5: Total = p1+p3 = 12, Gap = p3-p1 = -2, Label =
        /// "L" + "7" + "/" + "5". The events make p2 = 0 disable p3. With p2 = 1, p1 becomes 5*2 =
        /// 10 and p8 becomes "T" + (10-5-1) = "T4". Node 2's addr default takes the max over the
        /// addr column within 1 to 99.
        /// </summary>
        const string Config =
            "<parametersManager localize='true' showHelp='true' filterable='true'><plugins><plugin type='picker' assembly='CalraVia.GalviVex.Tests.dll' class='CalraVia.GalviVex.Tests.PickerPlugin'/></plugins><nodes>" +
            "<node id='1'><categories><category id='c1' tag='General'/></categories>" +
            "<parameters dataSource='/project/device'>" +
            "<parameter id='p1' idCat='c1' type='int' leaf='speed' tag='Speed'><default>10</default></parameter>" +
            "<parameter id='p2' idCat='c1' type='list' leaf='mode' tag='Mode'><default>0</default>" +
            "<list><list-item text='Off' value='0'/><list-item text='On' value='1'/></list></parameter>" +
            "<parameter id='p3' idCat='c1' type='numericrange' leaf='level' tag='Level'><default>5</default><range min='0' max='10'/></parameter>" +
            "<parameter id='p4' idCat='c1' leaf='total' tag='Total' computedOperator='+' computedValues='p1;p3'/>" +
            "<parameter id='p5' idCat='c1' leaf='gap' tag='Gap' computedOperator='-' computedValues='p3;p1'/>" +
            "<parameter id='p6' idCat='c1' leaf='label' tag='Label' computedOperator='concat' computedValues='p1;p3' concatenationString='/' prefix='L'/>" +
            "<parameter id='p8' idCat='c1' type='string' leaf='tagName' tag='Tag' regExp='[A-Z][0-9]+'/>" +
            "<parameter id='p7' idCat='c1' type='plugin' leaf='pick' tag='Pick' pluginType='picker'><pluginPars><par name='choice' value='B7'/></pluginPars></parameter>" +
            "</parameters></node>" +
            "<node id='2'><style><view mode='grd'/><editing allowAddOrRemoveItem='true' maxItems='16'/></style>" +
            "<events><onAddItem><action type='addNode'><template id='zoneTpl'/></action></onAddItem><onRemoveItem><action type='removeNode'/></onRemoveItem></events>" +
            "<parameters dataSource='/project/zones'><entity id='zone' tag='Zones'>" +
            "<col key='name' colName='Name' type='string' leaf='name'><default>Zone</default></col>" +
            "<col key='on' colName='On' type='list' leaf='on'><default>0</default><list><list-item text='No' value='0'/><list-item text='Yes' value='1'/></list></col>" +
            "<col key='addr' colName='Address' type='int' leaf='addr'><default mode='max'><range in='true'>" +
            "<min type='fix' value='1'/><max type='fix' value='99'/></range><columns><col mode='single' key='addr'/></columns></default></col>" +
            "</entity></parameters></node>" +
            "<node id='3'><style><view mode='grd'/><editing allowAddOrRemoveItem='true' maxPages='4'><tabPages allowRename='true'/></editing></style>" +
            "<parameters dataSource='/project/rooms'><entity id='room' tag='Rooms'><col key='name' colName='Name' type='string' leaf='name'/></entity></parameters></node></nodes>" +
            "<Templates><Template template_id='zoneTpl'><node id='zt'><categories><category id='zc' tag='Zone settings'/></categories>" +
            "<parameters dataSource='settings'><parameter id='zp' idCat='zc' type='int' leaf='delay' tag='Delay'><default>3</default></parameter></parameters></node></Template></Templates>" +
            "<event-declarations maxCycle='10'>" +
            "<event id='disable-property' priority='1' target='p3' origin='p2' conditionOp='=' conditionValue='0'/>" +
            "<event id='set-property-value' priority='2' target='p1' origin='p2' conditionOp='=' conditionValue='1' targetValue='{[p3]*2}'/>" +
            "<event id='set-property-value' priority='3' target='p8' origin='p2' conditionOp='=' conditionValue='1' targetValue='T{[p3]*2-[p3]-1}'/>" +
            "</event-declarations></parametersManager>";

        /// <summary>
        /// Mode starts at 0, so Level starts disabled; the single zone item and the single room
        /// already carry ids 1001 and 1002.
        /// </summary>
        const string Project =
            "<project><device><speed>7</speed><mode>0</mode><level>5</level><total/><gap/><label/><pick>A1</pick><tagName>T1</tagName></device>" +
            "<zones><item id='1001'><name>Zone A</name><addr>1</addr><on>0</on><settings><delay>4</delay></settings></item></zones>" +
            "<rooms><tabPage name='Ground'><item id='1002'><name>Hall</name></item></tabPage></rooms></project>";

        /// <summary>
        /// A new Guid for each instance keeps every test's files apart, so Dispose can delete the
        /// whole folder.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "galvivex" + Guid.NewGuid().ToString("N"));
        readonly List<KeyValuePair<string, Dictionary<string, object>>> _events = new List<KeyValuePair<string, Dictionary<string, object>>>();
        readonly GalviVexManager _editor;
        readonly XmlDocument _project = new XmlDocument();
        readonly Form _form = new Form();
        /// <summary>
        /// Ids handed out on RidRequired start here; that is why rows added in a test have id 2000.
        /// </summary>
        int _nextRid = 2000;

        public GalviVexManagerTests()
        {
            Directory.CreateDirectory(_dir);
            File.WriteAllText(Path.Combine(_dir, "params.xml"), Config);
            var item = new XmlDocument();
            // The xmlfilename is resolved against _dir, where params.xml was just written.
            item.LoadXml("<GalviVex id='2' xmlfilename='params.xml' linkedTo='1'/>");
            _editor = new GalviVexManager("app", new SDCComponentConfiguration(item.DocumentElement), "en", _dir, _dir, false,
                                          new BTThemeParser(), new Logger(), null);
            _editor.Id = 2;
            _editor.SdcEvent += (type, publisher, parameters) =>
            {
                _events.Add(new KeyValuePair<string, Dictionary<string, object>>(type, parameters));
                if (type == "ProjectModified")
                    _editor.Redraw(); // the host redraws the step after each change of the project
                // Only RidRequired expects an answer: the id is returned as a string and the
                // counter moves on. Every other event gets null.
                return type == "RidRequired" ? (_nextRid++).ToString() : null;
            };
            _editor.Init();
            _form.Controls.Add(_editor.TheControl);
            // The form is shown so the editor's controls report Visible as true, because a
            // WinForms control counts as visible only when its whole parent chain is.
            _form.Show();
            _project.LoadXml(Project);
            // FirstUpdate is the initial load; a later test shows it also runs the init events.
            _editor.SetProjectXml(_project, SetProjectXmlAction.FirstUpdate);
        }

        public void Dispose()
        {
            _editor.Dispose();
            _form.Dispose();
            Directory.Delete(_dir, true);
        }

        static IEnumerable<Control> All(Control root)
        {
            // Returns every descendant of root in depth-first preorder, root itself left out.
            return root.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }

        static string[] Texts(Control grid)
        {
            var tree = All(grid).OfType<TreeView>().Single();
            // The grid is expected to hold exactly one TreeView; its node texts come back in
            // preorder, the category first and then "Tag: value" entries.
            return Flatten(tree.Nodes).Select(n => n.Text).ToArray();
        }

        static IEnumerable<TreeNode> Flatten(TreeNodeCollection nodes)
        {
            return nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(Flatten(n.Nodes)));
        }

        [Fact]
        public void ShowsThePageOfAClickedNode()
        {
            _editor.ManageEvent("NodeClicked", new Dictionary<string, object> { { "selectedNode", "1" } });
            var grid = All(_editor.TheControl).OfType<VisualHint.SmartPropertyGrid.PropertyGrid>().Single();
            Assert.True(grid.Visible);
            Assert.Equal(new[] { "General", "Speed: 7", "Mode: Off", "Level: 5", "Total: 12", "Gap: -2", "Label: L7/5", "Tag: T1", "Pick: A1" }, Texts(grid));

            _editor.ManageEvent("NodeClicked", new Dictionary<string, object> { { "selectedNode", "2" } });
            var rows = All(_editor.TheControl).OfType<Janus.Windows.GridEX.GridEX>().Single().GetRows();
            Assert.Equal("Zone A", rows.Single().Cells["name"].Text);
        }

        VisualHint.SmartPropertyGrid.PropertyGrid ShowStaticPage()
        {
            _editor.ManageEvent("NodeClicked", new Dictionary<string, object> { { "selectedNode", "1" } });
            return All(_editor.TheControl).OfType<VisualHint.SmartPropertyGrid.PropertyGrid>().Single();
        }

        static VisualHint.SmartPropertyGrid.PropertyEnumerator Property(Control grid, string name)
        {
            // Matches on "name:" so category nodes, which have no colon, are never picked; the
            // node's Tag is the grid's property handle.
            return (VisualHint.SmartPropertyGrid.PropertyEnumerator)Flatten(All(grid).OfType<TreeView>().Single().Nodes)
                .First(n => n.Text.StartsWith(name + ":")).Tag;
        }

        Janus.Windows.GridEX.GridEX ShowGridPage()
        {
            _editor.ManageEvent("NodeClicked", new Dictionary<string, object> { { "selectedNode", "2" } });
            return All(_editor.TheControl).OfType<Janus.Windows.GridEX.GridEX>().Single();
        }

        void Click(string button)
        {
            // Takes the first button whose text matches exactly; PerformClick runs its handler
            // synchronously.
            All(_editor.TheControl).OfType<Button>().First(b => b.Text == button).PerformClick();
        }

        string Leaf(string path)
        {
            // A path that matches nothing fails with a NullReferenceException instead of an
            // assertion.
            return _project.SelectSingleNode(path).InnerText;
        }

        [Fact]
        public void EditsParametersAndCellsWithTheirChecks()
        {
            var grid = ShowStaticPage();
            // These three are rejected by the int type, by the 0-to-10 range of Level, and by the
            // regex [A-Z][0-9]+ because of the lower-case "t".
            Assert.False(grid.EditValue(Property(grid, "Speed"), "fast"));
            Assert.False(grid.EditValue(Property(grid, "Level"), "11"));
            Assert.False(grid.EditValue(Property(grid, "Tag"), "t2"));
            Assert.True(grid.EditValue(Property(grid, "Speed"), "20"));
            Assert.Equal("20", Leaf("/project/device/speed"));
            Assert.Contains(_events, e => e.Key == "ProjectModified");

            var gridEx = ShowGridPage();
            var row = gridEx.GetRows().Single();
            string error;
            // The int column refuses "one" and reports the reason through error.
            Assert.False(gridEx.UpdateCell(row, gridEx.Columns.First(c => c.Key == "addr"), "one", out error));
            Assert.True(gridEx.UpdateCell(row, gridEx.Columns.First(c => c.Key == "name"), "Zone B", out error));
            Assert.Equal("Zone B", Leaf("/project/zones/item[@id=1001]/name"));
            // A double click on the No/Yes list cell is expected to move it from 0 to 1.
            gridEx.DoubleClickCell(row, gridEx.Columns.First(c => c.Key == "on"));
            Assert.Equal("1", Leaf("/project/zones/item[@id=1001]/on"));
        }

        [Fact]
        public void AddsMovesAndRemovesRows()
        {
            var gridEx = ShowGridPage();
            Click("Add");
            // The new row's addr is 2: the max over the existing addr values, here 1, leads to the
            // next value. The name gets its default, "Zone".
            Assert.Equal("2", Leaf("/project/zones/item[@id=2000]/addr"));
            Assert.Equal("Zone", Leaf("/project/zones/item[@id=2000]/name"));

            // The grid is looked up again after each change, because the ProjectModified handler
            // redraws the editor.
            gridEx = ShowGridPage();
            // Row 1 is the added row; Up must make it the first item.
            gridEx.SelectRows(1);
            Click("Up");
            Assert.Equal("2000", _project.SelectSingleNode("/project/zones/item[1]/@id").Value);

            gridEx = ShowGridPage();
            gridEx.SelectRows(0);
            // The dialog handler is armed before the click, since Remove opens a modal
            // confirmation that blocks PerformClick until it closes.
            OnNextDialog(dialog => dialog.DialogResult = DialogResult.Yes);
            Click("Remove");
            Assert.Null(_project.SelectSingleNode("/project/zones/item[@id=2000]"));
            // After the removal only the original zone item remains, so the count reported is 1.
            Assert.Equal(1, _events.Last(e => e.Key == "DynamicNodeCountChanged").Value["count"]);
        }

        // Acts on the next modal dialog, as the user would.
        void OnNextDialog(Action<Form> act)
        {
            // This is the WinForms timer, whose Tick runs on the UI thread. It keeps firing inside
            // the modal dialog's message loop, which is what lets the action run while the click
            // is still blocked.
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
                if (dialog == null) return;
                // The timer stops before acting, so the action runs once, on the first modal form
                // it finds.
                timer.Stop();
                act(dialog);
            };
            timer.Start();
        }

        [Fact]
        public void AddsRenamesAndRemovesTabPages()
        {
            _editor.ManageEvent("NodeClicked", new Dictionary<string, object> { { "selectedNode", "3" } });
            // Node 3 starts with one page, "Ground", so Add page must leave two.
            Click("Add page");
            Assert.Equal(2, _project.SelectNodes("/project/rooms/tabPage").Count);

            OnNextDialog(dialog =>
            {
                All(dialog).OfType<Janus.Windows.GridEX.EditControls.MaskedEditBox>().Single().Text = "Upstairs";
                All(dialog).OfType<Janus.Windows.EditControls.UIButton>().First(b => b.Text == "OK").PerformClick();
            });
            Click("Rename page");
            Assert.NotNull(_project.SelectSingleNode("/project/rooms/tabPage[@name='Upstairs']"));

            // The remaining page must be "Ground", so the rename and the removal both acted on the
            // added page.
            Click("Remove page");
            Assert.Equal("Ground", _project.SelectSingleNode("/project/rooms/tabPage/@name").Value);
        }

        [Fact]
        public void AddedRowGetsANodeFromItsTemplate()
        {
            ShowGridPage();
            Click("Add");
            // The add action on node 2 must ask the host for a new node under node 2, built from
            // zoneTpl.
            var added = _events.Last(e => e.Key == "AddNode").Value;
            Assert.Equal(new List<string> { "2" }, added["fatherNodeIds"]);
            Assert.Equal(new List<string> { "zoneTpl" }, added["newNodeTemplateIds"]);

            string nodeId = ((List<string>)added["newNodeIds"]).Single();
            _editor.ManageEvent("NodeClicked", new Dictionary<string, object> { { "selectedNode", nodeId } });
            var grid = All(_editor.TheControl).OfType<VisualHint.SmartPropertyGrid.PropertyGrid>().Single();
            // The template's category and its Delay parameter make up the new page, and the
            // default 3 is written into the new item's settings.
            Assert.Equal(new[] { "Zone settings", "Delay: 3" }, Texts(grid));
            Assert.Equal("3", Leaf("/project/zones/item[@id=2000]/settings/delay"));
        }

        [Fact]
        public void EventsAndComputedParametersFollowAnEdit()
        {
            var grid = ShowStaticPage();
            // Mode is 0 in the project, so the disable-property event has switched Level off.
            Assert.False(Property(grid, "Level").Property.Enabled);
            // Setting Mode to On fires the set-property-value events: Speed becomes 5*2 = 10, so
            // Total is 10+5 = 15, Gap is 5-10 = -5, and the Tag becomes "T4".
            Assert.True(grid.EditValue(Property(grid, "Mode"), "On"));
            Assert.Equal("10", Leaf("/project/device/speed"));
            Assert.Contains("Total: 15", Texts(grid));
            Assert.Contains("Gap: -5", Texts(grid));
            Assert.Equal("T4", Leaf("/project/device/tagName"));

            // init events on a fresh project report its change
            _project.SelectSingleNode("/project/device/speed").InnerText = "7";
            _events.Clear();
            _editor.SetProjectXml(_project, SetProjectXmlAction.FirstUpdate);
            Assert.Contains(_events, e => e.Key == "ProjectModified");
        }

        [Fact]
        public void ValidatesAndExchangesValuesWithTheDevice()
        {
            // A non-integer speed must show up as one custom error at that leaf's absolute path.
            _project.SelectSingleNode("/project/device/speed").InnerText = "x";
            _editor.SetProjectXml(_project, SetProjectXmlAction.Reload);
            var errors = ((IValidable)_editor).GetCustomErrors();
            Assert.Equal("/project/device/speed", errors.Items.Single().AbsolutePath);

            // characters outside the localization set only warn
            _project.SelectSingleNode("/project/device/speed").InnerText = "7";
            // The underscore is outside the allowed class [A-Za-z0-9 ], which is expected to give
            // a warning, not an error. Speed is restored first so that this is the only item.
            _project.SelectSingleNode("/project/zones/item/name").InnerText = "Zone_A";
            _editor.SetLocalizationString(new List<string> { "[A-Za-z0-9 ]" });
            _editor.SetProjectXml(_project, SetProjectXmlAction.Reload);
            Assert.Equal(CalraVia.Core.Validation.ProjectsValidity.Severity.Warning, ((IValidable)_editor).GetCustomErrors().Items.Single().Severity);

            // Values coming from the device go in by parameter id; the page must then show Level
            // as 8.
            _editor.Update(new Hashtable { { "p3", "8" } }, true);
            Assert.Contains("Level: 8", Texts(ShowStaticPage()));
            Assert.Equal("8|*", _editor.RetrieveWritableParameters()["p3"]);
        }

        [Fact]
        public void FiltersChangesLanguageAndCallsAPlugin()
        {
            // Hiding p3 through Filter must take Level off the page once Draw rebuilds it.
            Assert.True(_editor.Filter(new List<CalraVia.Core.SDCCore.GUIItemStatus> { new CalraVia.Core.SDCCore.GUIItemStatus("p3", "", false) }));
            _editor.Draw();
            var grid = ShowStaticPage();
            Assert.DoesNotContain("Level: 5", Texts(grid));

            string path = Path.Combine(_dir, "master.it");
            // The resource file maps tag texts to translations, so "Speed" is expected to show as
            // "Velocita".
            File.WriteAllLines(path, new[] { "Speed=Velocita", "General=Generale" });
            _editor.ChangeLanguage("en", new CalraVia.Core.Resources.TxtResourceManager(path, "it"));
            grid = ShowStaticPage();
            Assert.Contains("Velocita: 7", Texts(grid));

            grid.SelectAndFocusProperty(Property(grid, "Pick"), false);
            // The "..." button of the plugin parameter creates the picker with its pluginPars, and
            // the chosen value is written to the leaf.
            All(grid).OfType<Button>().Single(b => b.Text == "...").PerformClick();
            Assert.Equal("B7", Leaf("/project/device/pick"));
        }
    }

    /// <summary>A plugin that picks the value its "choice" parameter names.</summary>
    public class PickerPlugin : CalraVia.GUI.Plugins.Common.PluginManagerBase
    {
        readonly string _choice;
        string _value;

        /// <summary>
        /// Only pars is used, and it must contain "choice", or the indexer throws
        /// KeyNotFoundException.
        /// </summary>
        public PickerPlugin(Dictionary<string, object> caller, Dictionary<string, string> pars, Dictionary<string, object> call)
        {
            _choice = pars["choice"];
        }

        /// <summary>
        /// Show opens no window: it just takes the configured choice as the value, so the test
        /// needs no dialog.
        /// </summary>
        public override void Show() { _value = _choice; }

        /// <summary>
        /// The response is always OK, so every pick is accepted.
        /// </summary>
        public override CalraVia.GUI.Plugins.Common.Response GetResponse() { return CalraVia.GUI.Plugins.Common.Response.OK; }

        public override string GetDescription() { return _value; }

        public override ArrayList GetValues() { return new ArrayList { _value }; }

        public override void SetValues(ArrayList values) { _value = (string)values[0]; }

        public override string GetXmlData() { return _value; }

        public override void SetXmlData(string data) { _value = data; }
    }
}
