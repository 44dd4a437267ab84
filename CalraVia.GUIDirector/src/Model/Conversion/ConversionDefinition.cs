namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>The kind of conversion and its rules file.</summary>
    internal class ConversionDefinition
    {
        internal ConversionDefinitionType ConversionType { get; set; }
        internal string RulesFile { get; set; }
    }
}
