namespace CalraVia.Core.FileManagement
{
    /// <summary>What an extra archive (.xtz) says of itself: the dir (kind of content) that it holds.</summary>
    public partial class ExtraXmlInfo
    {
        public string Dir { get; set; }
    }
}
