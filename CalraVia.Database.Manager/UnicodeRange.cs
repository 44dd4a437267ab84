namespace CalraVia.Database.Manager.src.DatabaseManager
{
    /// <summary>A range of unicode characters (hex code points) that a language pack can show.</summary>
    public partial class UnicodeRange
    {
        public string Min { get; set; }
        public string Max { get; set; }
    }
}
