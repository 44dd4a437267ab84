namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>A file of a foreign project; when Dir is set it lies in that extra archive, opened with DirPassword.</summary>
    internal class InputFile
    {
        internal InputFile(string id, string fileName)
        {
            Id = id;
            FileName = fileName;
        }

        internal InputFile(string id, string fileName, string dir, string dirPassword)
            : this(id, fileName)
        {
            Dir = dir;
            DirPassword = dirPassword;
        }

        internal string Id { get; private set; }
        internal string FileName { get; private set; }
        internal string Dir { get; private set; }
        internal string DirPassword { get; private set; }
    }
}
