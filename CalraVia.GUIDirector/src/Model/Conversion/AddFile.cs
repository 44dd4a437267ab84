namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>An extra (by dir) that the converted project takes from a folder of the device.</summary>
    internal class AddFile
    {
        internal AddFile(string dir, string sourceFolderPath)
        {
            Dir = dir;
            SourceFolderPath = sourceFolderPath;
        }

        internal string Dir { get; private set; }
        internal string SourceFolderPath { get; private set; }
    }
}
