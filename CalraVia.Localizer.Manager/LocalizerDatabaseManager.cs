namespace CalraVia.Localizer.Manager
{
    /// <summary>The localisation database of the devices' language packs.</summary>
    public partial class LocalizerDatabaseManager
    {
        /// <summary>A language of the localisation database that a device can show.</summary>
        public partial class LanguageProperties
        {
            /// <summary>The language code (for example "en").</summary>
            public string Code { get; set; }
        }
    }
}
