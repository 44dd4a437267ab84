namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// A device parameter: its id, its value as shown and, where the value was converted, the value as the device gave it.
    /// </summary>
    public partial class Parameter
    {
        public string Id { get; set; }

        public object Value { get; set; }

        public object OriginalValue { get; set; }
    }
}
