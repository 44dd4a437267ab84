namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>The files of a foreign project that are checked, and the checks, before it is converted.</summary>
    internal class CheckFile
    {
        internal InputFiles InputFiles { get; set; }
        internal ConversionControls ConversionControls { get; set; }
    }
}
