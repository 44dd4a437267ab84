namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>How a project file of another format (by extension id) is checked and turned into a project.</summary>
    internal class ProjectFileConversion
    {
        internal string ExtensionId { get; set; }
        internal CheckFile CheckFile { get; set; }
        internal ManageFiles ManageFiles { get; set; }
        internal AddFiles AddFiles { get; set; }
    }
}
