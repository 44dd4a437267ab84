using System.Drawing;
using CalraVia.GUI.Template.v2.TreeView;

namespace CalraVia.GUI.Template.v2
{
    /// <summary>
    /// Applies the application's theme (skin) to a WPF or WinForms control, chosen by the
    /// control's Tag (for example "standardForm/buttonsNext24Wpf"), or to a tree node, chosen by its class.
    /// </summary>
    /// <remarks>
    /// The shipped theme names only the colours of the tree nodes' classes: the other controls
    /// keep their own look.
    /// </remarks>
    public partial class BTThemeParser
    {
        public void ApplyTheme(object control)
        {
            var node = control as BTTreeNode;
            Color color;
            if (node != null && node.NodeClass != null && _nodeColors.TryGetValue(node.NodeClass, out color))
                node.ForeColor = color;
        }
    }
}
