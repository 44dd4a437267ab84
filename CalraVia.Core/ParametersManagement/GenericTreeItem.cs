using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>A node of the tree of visible nodes that the user checks: a category or a parameter.</summary>
    public partial class GenericTreeItem
    {
        public GenericTreeItem()
        {
            Children = new List<GenericTreeItem>();
        }

        public IParametersTreeItem LinkedItem { get; set; }
        public string Desc { get; set; }
        public bool? IsChecked { get; set; }
        public List<GenericTreeItem> Children { get; private set; }
    }
}
