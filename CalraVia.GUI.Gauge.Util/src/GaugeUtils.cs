/*
 * Looks up localized text for the gauge module in two static resource managers, a master one and a
 * values-monitor one, which callers assign before any lookup. Key-based methods pass both managers
 * to a shared multi-dictionary lookup, and the formatting overloads fill placeholders in the text
 * found.
 */
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using System.IO;
using System.Reflection;
using System.Windows;

namespace CalraVia.GUI.Gauge.Util
{
    /// <summary>
    /// Utility per il modulo
    /// </summary>
    internal class GaugeUtils
    {
        //manager for valuesMonitor's resources
        private static TxtResourceManager _valuesMonitorResourceManager;
        /// <summary>
        /// Write-only from outside, so it is read only by the lookups below.
        /// </summary>
        private static TxtResourceManager _master;

        public static TxtResourceManager ValuesMonitorResourceManager
        {
            get { return _valuesMonitorResourceManager; }
            set { _valuesMonitorResourceManager = value; }
        }

        public static TxtResourceManager Master
        {
            set { _master = value; }
        }

        public static string GetStringWithoutPrefix(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _master, _valuesMonitorResourceManager);
        }
        public static string GetString(string key)
        {
            // Keys are namespaced here, so "Title" is looked up as "Gauge.Title".
            return BTUtil.GetStringFromMultipleDictionary("Gauge." + key, _master, _valuesMonitorResourceManager);
        }

        internal static string GetString(string key, string arg0)
        {
            // If the found text holds more placeholders than arguments given, string.Format throws
            // a FormatException.
            return string.Format(GetString(key), arg0);
        }
        internal static string GetString(string key, string arg0, string arg1)
        {
            return string.Format(GetString(key), arg0, arg1);
        }
        internal static string GetString(string key, string arg0, string arg1,string arg2)
        {
            return string.Format(GetString(key), arg0,arg1,arg2);
        }

        internal static TxtResourceManager GetResourceManager(string langCode)
        {
            // For langCode "it" the second name becomes "CalraVia.GUI.ValuesMonitor.strings.it",
            // searched in the executing assembly's folder.
            return LanguageManager.InitLanguage("CalraVia.GUI.ValuesMonitor.Resources", string.Format("CalraVia.GUI.ValuesMonitor.strings.{0}", langCode),
                 langCode, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        }

        internal static Logger MyLogger { get; set; }
    }
}
