namespace CalraVia.Core.ParametersManagement
{
    /// <summary>A device parameter and its value, as read from the device.</summary>
    public partial class Parameter : ParametersTreeItem
    {
        public object Value { get; set; }
        /// <summary>The value in the device's own type, where Value holds it for display.</summary>
        public object OriginalValue { get; set; }
    }
}
