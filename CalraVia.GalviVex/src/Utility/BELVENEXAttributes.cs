/*
 * Holds process-wide static settings: language, log level, text-id mode, paths, plugin helper and
 * the loaded project XML. Other classes read these settings when they build resource managers and
 * plugin parameters.
 */
using System.Xml;
namespace CalraVia.GalviVex.Utility
{
    using CalraVia.GUI.Plugins.Common.Reflection;

    internal static class BELVENEXAttributes
    {
        internal static string LangCode { get; set; }

        internal static int LogLevel { get; set; }

        /// <summary>
        /// Localize.SetLanguageCode copies this flag into the resource manager, and
        /// GetPluginParametersFromCaller passes it to plugins as "textId".
        /// </summary>
        internal static bool TextId { get; set; }

        internal static string ApplicationName { get; set; }

        internal static PluginReflectionHelper PluginsHelper { get; set; }

        internal static string BasePath { get; set; }
        
        internal static string WorkingFolder { get; set; }
        
        internal static string TmpFolder { get; set; }

        internal static XmlDocument ProjectXml { get; set; }
    }
}
