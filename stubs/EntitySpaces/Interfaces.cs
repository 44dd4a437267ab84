// Stand-in for EntitySpaces.Interfaces (a library of another maker): the connection that every entity reads through.
namespace EntitySpaces.Interfaces
{
    /// <summary>How the SQL is sent: this stand-in only builds dynamic SQL.</summary>
    public enum esSqlAccessType { DynamicSQL }

    /// <summary>One named connection: the stand-in opens every connection string on SQLite, whatever the provider.</summary>
    public class esConnectionElement
    {
        public string Name { get; set; }
        public string ConnectionString { get; set; }
        public string Provider { get; set; }
        public string ProviderClass { get; set; }
        public esSqlAccessType SqlAccessType { get; set; }
        public string ProviderMetadataKey { get; set; }
        public string DatabaseVersion { get; set; }
    }

    /// <summary>The connection in use.</summary>
    public static class esConfigSettings
    {
        public static esConnectionElement DefaultConnection { get; set; }
    }
}
