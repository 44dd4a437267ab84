/*
 * Gives Parameter the Description that IParametersTreeItem requires beside Id.
 */
namespace CalraVia.Core.ParametersManagement
{
    public partial class Parameter : IParametersTreeItem
    {
        public string Description { get; set; }
    }
}
