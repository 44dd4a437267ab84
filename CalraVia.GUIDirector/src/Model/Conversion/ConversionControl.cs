namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>A check on an input file (by the file's Id) before a conversion.</summary>
    internal abstract class ConversionControl
    {
        internal string Id { get; set; }
    }
}
