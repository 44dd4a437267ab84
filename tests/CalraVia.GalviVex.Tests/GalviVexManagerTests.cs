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
        const string Config =
            "<parametersManager localize='false' showHelp='true'><nodes>" +
            "<node id='1'><categories><category id='c1' tag='General'/></categories>" +
            "<parameters dataSource='/project/device'>" +
            "<parameter id='p1' idCat='c1' type='int' leaf='speed' tag='Speed'><default>10</default></parameter>" +
            "<parameter id='p2' idCat='c1' type='list' leaf='mode' tag='Mode'><default>0</default>" +
            "<list><list-item text='Off' value='0'/><list-item text='On' value='1'/></list></parameter>" +
            "<parameter id='p3' idCat='c1' type='numericrange' leaf='level' tag='Level'><default>5</default><range min='0' max='10'/></parameter>" +
            "<parameter id='p4' idCat='c1' leaf='total' tag='Total' computedOperator='+' computedValues='p1;p3'/>" +
            "</parameters></node>" +
            "<node id='2'><style><view mode='grd'/><editing allowAddOrRemoveItem='true' maxItems='16'/></style>" +
            "<parameters dataSource='/project/zones'><entity id='zone' tag='Zones'>" +
            "<col key='name' colName='Name' type='string' leaf='name'><default>Zone</default></col>" +
            "<col key='addr' colName='Address' type='int' leaf='addr'><default mode='max'><range in='true'>" +
            "<min type='fix' value='1'/><max type='fix' value='99'/></range><columns><col mode='single' key='addr'/></columns></default></col>" +
            "</entity></parameters></node></nodes>" +
            "<event-declarations maxCycle='10'>" +
            "<event id='disable-property' priority='1' target='p3' origin='p2' conditionOp='=' conditionValue='0'/>" +
            "<event id='set-property-value' priority='2' target='p1' origin='p2' conditionOp='=' conditionValue='1' targetValue='{[p3]*2}'/>" +
            "</event-declarations></parametersManager>";

        const string Project =
            "<project><device><speed>10</speed><mode>0</mode><level>5</level><total/></device>" +
            "<zones><item id='1001'><name>Zone A</name><addr>1</addr></item></zones></project>";

        readonly string _dir = Path.Combine(Path.GetTempPath(), "galvivex" + Guid.NewGuid().ToString("N"));
        readonly List<KeyValuePair<string, Dictionary<string, object>>> _events = new List<KeyValuePair<string, Dictionary<string, object>>>();
        readonly GalviVexManager _editor;
        readonly XmlDocument _project = new XmlDocument();
        readonly Form _form = new Form();
        int _nextRid = 2000;

        public GalviVexManagerTests()
        {
            Directory.CreateDirectory(_dir);
            File.WriteAllText(Path.Combine(_dir, "params.xml"), Config);
            var item = new XmlDocument();
            item.LoadXml("<GalviVex id='2' xmlfilename='params.xml' linkedTo='1'/>");
            _editor = new GalviVexManager("app", new SDCComponentConfiguration(item.DocumentElement), "en", _dir, _dir, false,
                                          new BTThemeParser(), new Logger(), null);
            _editor.Id = 2;
            _editor.SdcEvent += (type, publisher, parameters) =>
            {
                _events.Add(new KeyValuePair<string, Dictionary<string, object>>(type, parameters));
                return type == "RidRequired" ? (_nextRid++).ToString() : null;
            };
            _editor.Init();
            _form.Controls.Add(_editor.TheControl);
            _form.Show();
            _project.LoadXml(Project);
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
            return root.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }

        static string[] Texts(Control grid)
        {
            var tree = All(grid).OfType<TreeView>().Single();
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
            Assert.Equal(new[] { "General", "Speed: 10", "Mode: Off", "Level: 5", "Total: 15" }, Texts(grid));

            _editor.ManageEvent("NodeClicked", new Dictionary<string, object> { { "selectedNode", "2" } });
            var rows = All(_editor.TheControl).OfType<Janus.Windows.GridEX.GridEX>().Single().GetRows();
            Assert.Equal("Zone A", rows.Single().Cells["name"].Text);
        }
    }
}
