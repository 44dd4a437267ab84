namespace CalraVia.Core.FileManagement
{
    /// <summary>A file that the protocol manager sends or receives.</summary>
    public partial class BTFileInfo
    {
        public enum BTFileType
        {
            Undefined,
            Xml,
            Configuration
        }

        public string FullPath { get; set; }
        public BTFileType FileType { get; set; }
    }
}
