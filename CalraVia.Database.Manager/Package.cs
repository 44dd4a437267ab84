namespace CalraVia.Database.Manager.src.DatabaseManager
{
    /// <summary>A language package of the localisation database.</summary>
    public partial class Package
    {
        public int Id { get; set; }

        public string Name { get; set; }
    }
}
