/*
 * Wraps a WinForms TreeView that fills this control and offers narrow operations on it: loading
 * the visible nodes of a BTTreeNodeCollection, selecting, scrolling, relabelling, restyling and
 * removing nodes. InitComponent must run first, since every other member uses the TreeView it
 * creates, and UnInit tears both controls down. The TreeView's AfterSelect is re-raised as
 * NodeSelected with this control as sender.
 */
namespace CalraVia.BTTree.Gui
{
    using CalraVia.BTTree.Model;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// The navigation tree control: a TreeView filling the control, fed with the nodes of a
    /// BTTreeNodeCollection.
    /// </summary>
    internal class BTTree : UserControl
    {
        private TreeView treeView;

        /// <summary>Raised when the user or the code selects a node.</summary>
        internal event TreeViewEventHandler NodeSelected;

        internal TreeView GetTreeView
        {
            get { return treeView; }
        }

        internal void InitComponent()
        {
            SuspendLayout();
            treeView = new TreeView();
            treeView.Dock = DockStyle.Fill;
            // Keeps the selected node highlighted when the tree loses focus.
            treeView.HideSelection = false;
            treeView.AfterSelect += TreeViewAfterSelect;
            Controls.Add(treeView);
            ResumeLayout(false);
        }

        internal void UnInit()
        {
            // The handler is detached before the nodes are cleared and the TreeView disposed, so
            // the teardown no longer reaches NodeSelected subscribers.
            treeView.AfterSelect -= TreeViewAfterSelect;
            treeView.Nodes.Clear();
            Controls.Remove(treeView);
            treeView.Dispose();
            // This control is disposed too, so the object must not be used after UnInit.
            Dispose();
        }

        private void TreeViewAfterSelect(object sender, TreeViewEventArgs e)
        {
            // Copying to a local keeps the null check and the call on the same delegate even if a
            // subscriber detaches in between.
            var handler = NodeSelected;
            if (handler != null)
                handler(this, e);
        }

        internal void SetTreeviewTag(String tag)
        {
            treeView.Tag = tag;
        }

        internal void SetImageList(ImageList imageList)
        {
            treeView.ImageList = imageList;
        }

        internal void BeginUpdate()
        {
            treeView.BeginUpdate();
        }

        internal void EndUpdate()
        {
            treeView.EndUpdate();
        }

        internal void ClearNodes()
        {
            treeView.Nodes.Clear();
        }

        /// <summary>
        /// Adds the visible root nodes, in their order, each with its visible descendants.
        /// </summary>
        internal void AddNodesToTreeView(BTTreeNodeCollection nodeCollection)
        {
            // An invisible root is skipped together with its whole subtree. Each added root gets
            // its Id as Name, so it can be found by key in the TreeView's node collections, and
            // its ImageName as both image keys, which index the list set through SetImageList.
            foreach (BTTreeTreeNode root in nodeCollection.GetRootNodes())
            {
                if (!root.Visible)
                    continue;
                root.Name = root.Id;
                root.ImageKey = root.ImageName;
                root.SelectedImageKey = root.ImageName;
                treeView.Nodes.Add(root);
                root.AddChildNodesRecursively(root.ChildNodes);
            }
        }

        internal void ExpandAll()
        {
            treeView.ExpandAll();
        }

        internal void SelectNode(BTTreeTreeNode node)
        {
            treeView.SelectedNode = node;
        }

        internal void EnsureSelectedNodeVisible()
        {
            if (treeView.SelectedNode != null)
                treeView.SelectedNode.EnsureVisible();
        }

        internal void EnsureTopVisible()
        {
            // Does nothing on an empty tree; otherwise it scrolls the first root into view.
            if (treeView.Nodes.Count > 0)
                treeView.Nodes[0].EnsureVisible();
        }

        /// <summary>Shows the node's own description (text, localized text, count).</summary>
        internal void SetTextNode(BTTreeTreeNode node)
        {
            node.Text = node.GetNodeDescription();
        }

        /// <summary>Shows the given text; a node with manual text keeps it under language changes and counts.</summary>
        internal void SetTextNodeWithText(BTTreeTreeNode node, String text)
        {
            node.TextWithoutCount = text;
            // The given text is stored as TextWithoutCount either way, but a manual-text node
            // displays its own description instead.
            node.Text = node.IsManualText ? node.GetNodeDescription() : text;
        }

        internal bool SetFontColor(List<BTTreeTreeNode> nodes, Color color)
        {
            nodes.ForEach(node => node.ForeColor = color);
            return true;
        }

        internal bool SetFontStyle(List<BTTreeTreeNode> nodes, FontStyle style)
        {
            // A null NodeFont means the node inherits the tree's font, so that font is the base;
            // family and size stay, and only the style is replaced.
            nodes.ForEach(node => node.NodeFont = new Font(node.NodeFont ?? treeView.Font, style));
            return true;
        }

        internal bool SetFontSize(List<BTTreeTreeNode> nodes, float size)
        {
            nodes.ForEach(node =>
            {
                Font font = node.NodeFont ?? treeView.Font;
                // Keeps family and style and replaces the size, e.g. a bold 8.25 pt font becomes
                // bold at 12 pt. Like the colour and style setters, this always returns true.
                node.NodeFont = new Font(font.FontFamily, size, font.Style);
            });
            return true;
        }

        internal bool RemoveNode(BTTreeTreeNode node)
        {
            // Returns false for null and for any node not shown in this tree, including a detached
            // node whose TreeView is null.
            if (node == null || node.TreeView != treeView)
                return false;
            node.Remove();
            return true;
        }
    }
}
