/*
 * Looks up localized text for the image component. It keeps two static text resource managers and
 * prefixes every key with "ImageComponent." before querying both. Overloads then fill "{0}"-style
 * placeholders with String.Format. Because the state is static, each assignment replaces the
 * managers and the logger for every caller in the process.
 */
using System;
using System.IO;
using System.Reflection;
using CalraVia.Core.Resources;
using CalraVia.GUI.ImageComponent.Properties;
using CalraVia.Core.Utils;
using CalraVia.Core.Logging;

namespace CalraVia.GUI.ImageComponent.Util
{
    class ImageUtils
    {
        private static TxtResourceManager _valuesMonitorResourceManager;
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

        /// <summary>
        /// The key is prefixed, so GetString("Title") looks up "ImageComponent.Title" in the master
        /// and values-monitor dictionaries together.
        /// </summary>
        public static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary("ImageComponent." + key, _master, _valuesMonitorResourceManager);			
        }

        /// <summary>
        /// The arguments fill placeholders in the looked-up text, so "Valve {0}" with arg0 "3"
        /// gives "Valve 3".
        /// </summary>
        internal static string GetString(string key, string arg0)
        {
            return String.Format(GetString(key), arg0);
        }

        internal static string GetString(string key, string arg0, string arg1)
        {
            return String.Format(GetString(key), arg0, arg1);
        }

        internal static String GetString(string key, string arg0, string arg1, string arg2)
        {
            return String.Format(GetString(key), arg0, arg1, arg2);
        }

        /// <summary>
        /// For langCode "it", the strings name becomes "CalraVia.GUI.ValuesMonitor.strings.it".
        /// Files are sought beside the executing assembly.
        /// </summary>
        internal static TxtResourceManager GetResourceManager(string langCode)
        {
            TxtResourceManager res = LanguageManager.InitLanguage("CalraVia.GUI.ValuesMonitor.Resources", String.Format("CalraVia.GUI.ValuesMonitor.strings.{0}", langCode), langCode, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
            return res;
        }

        internal static Logger MyLogger { get; set; }
    }
}
