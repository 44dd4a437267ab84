using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace CalraVia.Core.ParametersManagement
{
    public partial class ParametersTree
    {
        /// <summary>The tree as the node selector shows it: each category with its parameters under it, all visible.</summary>
        public List<GenericTreeItem> NodesTreeWithCategoriesAndParameters
        {
            get
            {
                var nodes = new List<GenericTreeItem>();
                foreach (Category category in Categories)
                {
                    var node = new GenericTreeItem { LinkedItem = category, Desc = category.Description, IsChecked = true };
                    foreach (Parameter parameter in category.Parameters)
                        node.Children.Add(new GenericTreeItem { LinkedItem = parameter, Desc = parameter.Description, IsChecked = true });
                    nodes.Add(node);
                }
                return nodes;
            }
        }

        /// <summary>The value of each parameter by its id, as text, the form that the SDC components read (a yes/no value 1 or 0, as the screen's list).</summary>
        public Hashtable ToKeyParametersHashtable()
        {
            var values = new Hashtable();
            foreach (Category category in Categories)
                foreach (Parameter parameter in category.Parameters)
                    values[parameter.Id] = parameter.Value is bool ? ((bool)parameter.Value ? "1" : "0") : Convert.ToString(parameter.Value, CultureInfo.InvariantCulture);
            return values;
        }
    }
}
