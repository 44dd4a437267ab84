namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>One file of the converted project: made from the input files by the conversion definition.</summary>
    internal class ManageFile
    {
        internal InputFiles InputFiles { get; set; }
        internal OutputFile OutputFile { get; set; }
        internal ConversionControls ConversionControls { get; set; }
        internal ConversionDefinition ConversionDefinition { get; set; }
    }
}
