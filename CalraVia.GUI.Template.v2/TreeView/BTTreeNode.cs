using System.Windows.Forms;

namespace CalraVia.GUI.Template.v2.TreeView
{
    /// <summary>
    /// Tree node whose look the theme chooses by its class (NodeClass), as controls by their Tag.
    /// </summary>
    public class BTTreeNode : TreeNode
    {
        protected string _nodeClass;

        public string NodeClass
        {
            get { return _nodeClass; }
            set { _nodeClass = value; }
        }
    }
}
