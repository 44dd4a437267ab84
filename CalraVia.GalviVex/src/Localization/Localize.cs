/*
 * Looks up UI strings through two resource managers held in static fields, one supplied by the
 * caller and one built here for GalviVex's own language files. Each field starts null and is
 * filled only by its setter, so GetString passes null for any manager whose setter has not yet
 * run. The overloads with arguments use the looked-up text as a composite format string.
 */
namespace CalraVia.GalviVex.Localization
{
    using System.IO;
    using System.Reflection;
    using CalraVia.GalviVex.Utility;
    using CalraVia.Core.Resources;
    using CalraVia.Core.Utils;

    internal class Localize
    {
        private static TxtResourceManager _callerResManager;
        private static TxtResourceManager _galviVexResourceManager;

        internal static void SetCallerResManager(TxtResourceManager callerRm)
        {
            _callerResManager = callerRm;
        }

        internal static string GetString(string key)
        {
            // Both managers are handed to BTUtil on every call, the caller's manager before
            // GalviVex's.
            return BTUtil.GetStringFromMultipleDictionary(key, _callerResManager, _galviVexResourceManager);
        }

        internal static string GetString(string key, string arg0)
        {
            // The resource text acts as the format pattern. For example, a text of "{0} pages"
            // with arg0 "3" gives "3 pages".
            return string.Format(GetString(key), arg0);
        }

        internal static string GetString(string key, string arg0, string arg1)
        {
            return string.Format(GetString(key), arg0, arg1);
        }

        internal static string GetString(string key, string arg0, string arg1, string arg2)
        {
            return string.Format(GetString(key), arg0, arg1, arg2);
        }

        private static TxtResourceManager CreateBELVENEXResourceManager(string langCode)
        {
            return LanguageManager.InitLanguage("GalviVex.Resources", string.Format("GalviVex.strings.{0}", langCode), langCode, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        }

        internal static void SetLanguageCode(string langCode)
        {
            _galviVexResourceManager = CreateBELVENEXResourceManager(langCode);
            // TextID is copied from the global flag only at this moment, so a later change to
            // BELVENEXAttributes.TextId has no effect until SetLanguageCode runs again.
            _galviVexResourceManager.TextID = BELVENEXAttributes.TextId;
        }
    }
}
