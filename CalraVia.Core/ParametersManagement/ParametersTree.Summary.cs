namespace CalraVia.Core.ParametersManagement
{
    /// <summary>The parameters of a device, by category.</summary>
    public partial class ParametersTree
    {
    }
}
