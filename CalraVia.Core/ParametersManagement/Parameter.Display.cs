namespace CalraVia.Core.ParametersManagement
{
    public partial class Parameter
    {
        public Kinds Kind { get; set; }

        /// <summary>Key of the value's text, for a value chosen from a list (0 for none).</summary>
        public int ValueKey { get; set; }

        /// <summary>Key of the unit of a time value (0 for none).</summary>
        public int UnitKey { get; set; }

        public string Sign { get; set; }

        public bool Visible { get; set; }
    }
}
