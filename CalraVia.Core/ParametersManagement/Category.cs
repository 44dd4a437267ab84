using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>A group of device parameters (a function of the device).</summary>
    public partial class Category : IParametersTreeItem
    {
        public Category()
        {
            Parameters = new List<Parameter>();
        }

        public string Id { get; set; }
        public string Description { get; set; }
        public List<Parameter> Parameters { get; private set; }
    }
}
