using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>A group of device parameters (a function of the device).</summary>
    public partial class Category : ParametersTreeItem
    {
        public Category()
        {
            Parameters = new List<Parameter>();
        }

        public List<Parameter> Parameters { get; private set; }
    }
}
