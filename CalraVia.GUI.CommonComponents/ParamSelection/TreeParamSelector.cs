/*
 * Shows parameter items as a checkable tree and writes the user's choices back into the same
 * items. SetData builds one node per item, recursing into its children and keeping each item in
 * its node's Tag. GetData walks the nodes again and copies each node's check state into its item,
 * so SetData must come first and the caller's objects are changed in place. The OK and Cancel
 * buttons close the form with the matching DialogResult.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Forms;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.CommonComponents.ParamSelection
{
    /// <summary>A dialog with the parameter tree of the device where the user checks the nodes to see.</summary>
    public class TreeParamSelector : Form
    {
        private readonly TreeView _tree = new TreeView { CheckBoxes = true, Dock = DockStyle.Fill };
        private readonly TxtResourceManager _deviceRM;
        /// <summary>
        /// The list given to SetData, returned by GetData once the check states have been written
        /// into its items.
        /// </summary>
        private List<GenericTreeItem> _items;

        public TreeParamSelector(string language, bool textId, TxtResourceManager deviceRM)
        {
            _deviceRM = deviceRM;
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Bottom };
            Controls.AddRange(new Control[] { _tree, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
        }

        public BTThemeParser Theme { get; set; }
        public CultureInfo UICulture { get; set; }

        public void SetData(List<GenericTreeItem> items)
        {
            _items = items;
            _tree.Nodes.Clear();
            AddNodes(_tree.Nodes, items);
        }

        /// <summary>The items given, with the check state that the user left on their nodes.</summary>
        public List<GenericTreeItem> GetData()
        {
            ReadNodes(_tree.Nodes);
            return _items;
        }

        private void AddNodes(TreeNodeCollection nodes, List<GenericTreeItem> items)
        {
            foreach (GenericTreeItem item in items)
            {
                // The label is the resource text for Desc when a resource manager is given and
                // returns non-empty text; otherwise Desc itself is shown.
                string text = _deviceRM == null || item.Desc == null ? null : _deviceRM.GetString(item.Desc);
                TreeNode node = nodes.Add(string.IsNullOrEmpty(text) ? item.Desc : text);
                node.Tag = item;
                // Anything but an explicit false starts checked.
                node.Checked = item.IsChecked != false;
                AddNodes(node.Nodes, item.Children);
            }
        }

        private static void ReadNodes(TreeNodeCollection nodes)
        {
            // Relies on every node's Tag holding the item that AddNodes stored there.
            foreach (TreeNode node in nodes)
            {
                ((GenericTreeItem)node.Tag).IsChecked = node.Checked;
                ReadNodes(node.Nodes);
            }
        }
    }
}
