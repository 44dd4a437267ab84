/*
 * Exercises BTTreeManager on a real WinForms TreeView. The constructor writes a tree definition
 * and an English resource file into a temporary folder, builds the manager from an item
 * configuration, runs Init and then Draw, and hosts the control in a shown form. It also records
 * every SdcEvent the tree raises. Each test drives the tree through ManageEvent,
 * SetSelectedObject, SetData with ValidationPerformed, Filter or ChangeLanguage, then checks nodes
 * found by id together with the recorded events. The event list is emptied after setup, so each
 * test sees only the events its own steps cause.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTTree.Manager;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using CalraVia.GUI.Template.v2.TreeView;
using CalraVia.SdcComponent;
using Xunit;

namespace CalraVia.BTTree.Tests
{
    // The tree as SDC drives it: created from its item's configuration, Init, Draw, events in and out.
    public class BTTreeManagerTests : IDisposable
    {
        /// <summary>
        /// Nodes 1 and 4 sit at the root, with 2 and 3 under 1. Node 2 has addEnabled, node 3 is
        /// linked to the devName category, and node 4 carries cmpType alarms. The zone template
        /// supplies nodes added at run time. Every text is a resource key that Master resolves.
        /// </summary>
        const string TreeXml =
            "<bttree applyCounting='true' applyStyle='true' localize='true' filterable='true'>" +
            "<node id='1' text='node.device'><node id='2' text='node.zones' addEnabled='true'/>" +
            "<node id='3' text='node.name' linkedCategory='devName'/></node>" +
            "<node id='4' text='node.alarms' cmpType='alarms'/>" +
            "<templates><node template_id='zone' text='node.zone'/></templates></bttree>";

        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own folder for the tree,
        /// theme and resource files.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "bttree" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Each raised event's type and parameters, kept in the order raised; tests pick them out
        /// by type.
        /// </summary>
        readonly List<KeyValuePair<string, Dictionary<string, object>>> _events = new List<KeyValuePair<string, Dictionary<string, object>>>();
        readonly BTTreeManager _tree;
        /// <summary>
        /// The TreeView that Draw places as the first child of the manager's control; every node
        /// lookup goes through it.
        /// </summary>
        readonly TreeView _view;
        readonly Form _form = new Form();

        public BTTreeManagerTests()
        {
            Directory.CreateDirectory(_dir);
            // The item's xmlfilename names this file, and _dir is passed as the folder arguments,
            // so the file must exist before the manager is built.
            File.WriteAllText(Path.Combine(_dir, "tree.xml"), TreeXml);
            var item = new XmlDocument();
            item.LoadXml("<BTTree id='1' xmlfilename='tree.xml' linkedTo='2'/>");
            // The English texts follow the key order in Master, so node.device becomes Device,
            // node.zones becomes Zones, and so on up to node.zone becoming Zone.
            _tree = new BTTreeManager("app", new SDCComponentConfiguration(item.DocumentElement), "en", _dir, _dir, false,
                                      Theme(), null, Master("en", "Device", "Zones", "Name", "Alarms", "Zone"));
            // Id 1 matches the OwnerId the styling test gives its validity.
            _tree.Id = 1;
            // The handler returns null as its answer to every event.
            _tree.SdcEvent += (type, publisher, parameters) => { _events.Add(new KeyValuePair<string, Dictionary<string, object>>(type, parameters)); return null; };
            _tree.Init();
            _tree.Draw();
            _view = (TreeView)_tree.TheControl.Controls[0];
            _form.Controls.Add(_tree.TheControl);
            _form.Show();
            // Drops the events raised while building and showing the tree, so Single and
            // DoesNotContain checks count only what the test itself causes.
            _events.Clear();
        }

        TxtResourceManager Master(string lang, params string[] texts)
        {
            string[] keys = { "node.device", "node.zones", "node.name", "node.alarms", "node.zone" };
            string path = Path.Combine(_dir, "master." + lang);
            // Writes one key=text line per key, taking the text at the same index. Master("en",
            // "Device", …) writes node.device=Device. texts needs at least five entries, or the
            // indexer throws.
            File.WriteAllLines(path, keys.Select((k, i) => k + "=" + texts[i]));
            return new TxtResourceManager(path, lang);
        }

        // The program's shipped theme, loaded as the program loads it from its folder.
        BTThemeParser Theme()
        {
            return BTThemeParser.CreateInstance("app", _dir, "theme.zip", AppDomain.CurrentDomain.BaseDirectory, _dir, 0, LogComponentLevels.None);
        }

        TreeNode Find(string id)
        {
            // Searches all levels by node key and returns null when no node has that key; the
            // removal and filter tests rely on the null.
            return _view.Nodes.Find(id, true).FirstOrDefault();
        }

        public void Dispose()
        {
            _tree.Dispose();
            _form.Dispose();
            // Deletes the folder with everything written into it, including the resource files for
            // other languages.
            Directory.Delete(_dir, true);
        }

        [Fact]
        public void BuildsTheTreeAndRaisesNodeClickedOnSelection()
        {
            // Node texts come from the English resource, not from the keys in the XML.
            Assert.Equal(new[] { "Device", "Alarms" }, _view.Nodes.Cast<TreeNode>().Select(n => n.Text));
            Assert.Equal(new[] { "Zones", "Name" }, _view.Nodes[0].Nodes.Cast<TreeNode>().Select(n => n.Text));

            // Selecting in the view, as a user would, raises NodeClicked with the node id and its
            // cmpType.
            _view.SelectedNode = Find("4");
            var clicked = _events.Single(e => e.Key == "NodeClicked").Value;
            Assert.Equal("4", clicked["selectedNode"]);
            Assert.Equal("alarms", clicked["cmpType"]);

            // Selecting from code moves the selection but raises no further NodeClicked; only the
            // click above stays in the list.
            _tree.SetSelectedObject("2");
            Assert.Same(Find("2"), _view.SelectedNode);
            Assert.Single(_events, e => e.Key == "NodeClicked");
        }

        [Fact]
        public void AddsAndRemovesTemplateNodesOnRequest()
        {
            // The three lists run in parallel: new id 20 is added under father 2, built from
            // template zone.
            _tree.ManageEvent("AddNode", new Dictionary<string, object>
            {
                { "newNodeIds", new List<string> { "20" } }, { "fatherNodeIds", new List<string> { "2" } },
                { "newNodeTemplateIds", new List<string> { "zone" } }
            });
            // Node 20 is looked up only after EnableGraphicUpd has been sent.
            _tree.ManageEvent("EnableGraphicUpd", null);
            // The text comes from the template's key node.zone.
            Assert.Equal("Zone", Find("20").Text);
            Assert.Same(Find("2"), Find("20").Parent);

            _tree.ManageEvent("RemoveNode", new Dictionary<string, object> { { "nodeId", "20" } });
            _tree.ManageEvent("EnableGraphicUpd", null);
            Assert.Null(Find("20"));
            // The tree acknowledges the removal with AckRemoveNode, which carries the same id.
            Assert.Equal("20", _events.Single(e => e.Key == "AckRemoveNode").Value["nodeId"]);
        }

        [Fact]
        public void RedrawAroundAProjectUpdateKeepsTheSelectedPage()
        {
            _tree.SetSelectedObject("2");
            // Models a project update. Node 2 stays selected through the disable/enable pair, and
            // no NodeClicked is raised again, so the host is not told of a new click.
            _tree.ManageEvent("DisableGraphicUpd", null);
            _tree.ManageEvent("EnableGraphicUpd", null);
            Assert.Same(Find("2"), _view.SelectedNode);
            Assert.DoesNotContain(_events, e => e.Key == "NodeClicked");
        }

        [Fact]
        public void AddingUnderANodeThatAllowsNoAdditionIsCollectedAsError()
        {
            // Father 4 has no addEnabled, so the request is refused.
            _tree.ManageEvent("AddNode", new Dictionary<string, object>
            {
                { "newNodeIds", new List<string> { "20" } }, { "fatherNodeIds", new List<string> { "4" } },
                { "newNodeTemplateIds", new List<string> { "zone" } }
            });
            // The refusal arrives as an ErrorCollected event that carries the exception; it is not
            // thrown out of ManageEvent.
            var error = (Exception)_events.Single(e => e.Key == "ErrorCollected").Value["exception"];
            Assert.Equal("Nodes cannot be added under this node", error.Message);
        }

        [Fact]
        public void RefreshesCountsAndLabels()
        {
            // With counting applied, a count of 3 turns Zones into Zones (3).
            _tree.ManageEvent("DynamicNodeCountChanged", new Dictionary<string, object> { { "nodeId", "2" }, { "count", 3 }, { "isModified", false } });
            Assert.Equal("Zones (3)", Find("2").Text);

            // LabelRefresh replaces the whole text, so no resource lookup is involved.
            _tree.ManageEvent("LabelRefresh", new Dictionary<string, object> { { "nodeId", "4" }, { "newLabel", "Alarm list" } });
            Assert.Equal("Alarm list", Find("4").Text);

            // Node 3 is linked to devName. Its new value becomes its text and is raised as
            // LinkedNodeTextChanged with the category and the value.
            _tree.ManageEvent("PropertyModified", new Dictionary<string, object> { { "nodeId", "3" }, { "linkedToNode", "3" }, { "nodeValue", "Boiler" } });
            Assert.Equal("Boiler", Find("3").Text);
            var linked = _events.Single(e => e.Key == "LinkedNodeTextChanged").Value;
            Assert.Equal("devName", linked["category"]);
            Assert.Equal("Boiler", linked["value"]);
        }

        [Fact]
        public void StylesNodesByValidityAndModification()
        {
            // Maps leaf names to node ids: speed to node 2 and mode to node 3. A validity item on
            // a leaf styles the nodes listed for it.
            _tree.SetData(new Hashtable { { "speed", new List<string> { "2" } }, { "mode", new List<string> { "3" } } });
            var validity = new ProjectValidity { OwnerId = 1 };
            validity.Add(new ValidityItem { Leaf = "speed", Severity = Severity.HIGH });
            validity.Add(new ValidityItem { Leaf = "mode", Severity = Severity.MEDIUM });
            var group = new ProjectValidityGroup();
            group.SetProjectValidity(validity);

            // HIGH on speed makes node 2 NodeNotValid and red. MEDIUM on mode makes node 3
            // NodeWarning and dark orange. Node 4, with no leaf, stays NodeValid.
            _tree.ValidationPerformed(group, true);
            Assert.Equal("NodeNotValid", ((BTTreeNode)Find("2")).NodeClass);
            Assert.Equal("NodeWarning", ((BTTreeNode)Find("3")).NodeClass);
            Assert.Equal("NodeValid", ((BTTreeNode)Find("4")).NodeClass);
            Assert.Equal(Color.Red, Find("2").ForeColor);
            Assert.Equal(Color.DarkOrange, Find("3").ForeColor);

            // After the reset, changing node 4 without a link marks it NodeModified in blue, while
            // node 2 returns to Default in black.
            _tree.ResetStyleToDefault();
            _tree.ManageEvent("PropertyModified", new Dictionary<string, object> { { "nodeId", "4" }, { "linkedToNode", null }, { "nodeValue", "x" } });
            Assert.Equal("NodeModified", ((BTTreeNode)Find("4")).NodeClass);
            Assert.Equal("Default", ((BTTreeNode)Find("2")).NodeClass);
            Assert.Equal(Color.Blue, Find("4").ForeColor);
            Assert.Equal(Color.Black, Find("2").ForeColor);
        }

        [Fact]
        public void FiltersNodesAndChangesLanguage()
        {
            _view.SelectedNode = Find("4");
            // Status false for node 4 hides it; Filter returns true, and the node disappears at
            // the next Draw.
            Assert.True(_tree.Filter(new List<GUIItemStatus> { new GUIItemStatus("4", "", false) }));
            _tree.Draw();
            Assert.Null(Find("4"));
            // The hidden node was selected, so the selection moves to node 1 and is reported
            // through NodeClicked.
            Assert.Equal("1", _events.Last(e => e.Key == "NodeClicked").Value["selectedNode"]);

            // The count set before the language change is kept: the Italian text becomes Zone (3).
            _tree.ManageEvent("DynamicNodeCountChanged", new Dictionary<string, object> { { "nodeId", "2" }, { "count", 3 }, { "isModified", false } });
            _tree.ChangeLanguage("it", Master("it", "Dispositivo", "Zone", "Nome", "Allarmi", "Zona"));
            Assert.Equal("Dispositivo", Find("1").Text);
            Assert.Equal("Zone (3)", Find("2").Text);

            // For ar, the count is joined directly to the text, with no space and no parentheses.
            _tree.ChangeLanguage("ar", Master("ar", "جهاز", "مناطق", "اسم", "إنذارات", "منطقة"));
            Assert.Equal("مناطق3", Find("2").Text);
        }
    }
}
