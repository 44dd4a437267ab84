namespace CalraVia.BTTree.Gui
{
    using CalraVia.BTTree.Model;
    using CalraVia.GUI.Template.v2;
    using System.Windows.Forms;

    /// <summary>
    /// Applies the theme to the tree control and to its nodes, each node by its class
    /// (Default, NodeModified, NodeNotValid, NodeWarning, NodeValid).
    /// </summary>
    internal static class BTTreeUtility
    {
        internal static BTThemeParser ThemeParser { get; set; }

        internal static void ApplyTheme(TreeView treeView)
        {
            if (ThemeParser == null || treeView == null)
                return;
            ThemeParser.ApplyTheme(treeView);
            ApplyThemeToNodes(treeView.Nodes);
        }

        private static void ApplyThemeToNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                var btNode = node as BTTreeTreeNode;
                if (btNode != null)
                    ApplyThemeToBTTreeNode(btNode, false);
                ApplyThemeToNodes(node.Nodes);
            }
        }

        /// <summary>Applies the theme to the node; updateTreeUI redraws the tree that shows it.</summary>
        internal static void ApplyThemeToBTTreeNode(BTTreeTreeNode node, bool updateTreeUI)
        {
            if (ThemeParser == null)
                return;
            ThemeParser.ApplyTheme(node);
            if (updateTreeUI && node.TreeView != null)
                node.TreeView.Invalidate();
        }
    }
}
