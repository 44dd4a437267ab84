namespace CalraVia.Core.ParametersManagement
{
    /// <summary>A node of a parameters tree (a category or a parameter), which a tree item links to.</summary>
    public abstract partial class ParametersTreeItem
    {
        public string Id { get; set; }
        public string Description { get; set; }
    }
}
