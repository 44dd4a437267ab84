namespace CalraVia.Core.ParametersManagement
{
    /// <summary>A node of a parameters tree (a category or a parameter), which a tree item links to.</summary>
    public interface IParametersTreeItem
    {
        string Id { get; }
        string Description { get; }
    }
}
