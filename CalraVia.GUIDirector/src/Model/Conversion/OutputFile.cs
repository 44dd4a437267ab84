namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>A file of the converted project; when Dir is set it goes into that extra archive.</summary>
    internal class OutputFile
    {
        internal OutputFile(string id, string fileName)
        {
            Id = id;
            FileName = fileName;
        }

        internal OutputFile(string id, string fileName, string dir)
            : this(id, fileName)
        {
            Dir = dir;
        }

        internal string Id { get; private set; }
        internal string FileName { get; private set; }
        internal string Dir { get; private set; }
    }
}
