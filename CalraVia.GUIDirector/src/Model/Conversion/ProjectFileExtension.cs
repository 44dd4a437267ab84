namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>A project file extension of another format and the password of its archive.</summary>
    internal class ProjectFileExtension
    {
        internal string Id { get; set; }
        internal string Name { get; set; }
        internal string Password { get; set; }
    }
}
