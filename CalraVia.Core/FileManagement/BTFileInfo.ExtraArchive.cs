namespace CalraVia.Core.FileManagement
{
    public partial class BTFileInfo
    {
        public BTFileInfo()
        {
        }

        /// <summary>A file, an extra archive when it is one, opened with the password.</summary>
        public BTFileInfo(string fullPath, string password)
        {
            FullPath = fullPath;
            Password = password;
        }

        public string Password { get; set; }

        /// <summary>What the extra archive says of itself, once CreateExtraXMLFileInfo has read it.</summary>
        public ExtraXmlInfo ExtraXmlInfo { get; set; }

        public void CreateExtraXMLFileInfo()
        {
            ExtraXmlInfo = ExtraFileManager.GetExtraXmlInfo(Password, FullPath);
        }
    }
}
