using CalraVia.Core.Resources;

namespace calravia.GUIMaster.Localization
{
    /// <summary>
    /// The main window's texts: GUIMaster.Resources/GUIMaster.strings.&lt;language&gt;.resources beside the assembly,
    /// loaded by GenericUtilities.InitResourceManager for the current language.
    /// </summary>
    internal static class Localizer
    {
        internal static TxtResourceManager ResourceManager { get; set; }

        internal static string GetString(string key)
        {
            return ResourceManager.GetString(key);
        }
    }
}
