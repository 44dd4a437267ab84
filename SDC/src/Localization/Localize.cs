/*
 * Keeps two static dictionaries: the caller's, and an SDC one loaded for a language. GetString
 * passes both to BTUtil, the caller's first, so SetLanguage must run before any lookup.
 */
using System.Windows;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using System.Reflection;
using System.IO;

namespace CalraVia.SDC.Localization  {
	internal class Localize {

		internal static TxtResourceManager GetCallerResourceManager {
			get { return _callerResourceManager; }
		}
		private static TxtResourceManager _callerResourceManager { get; set; }
		private static TxtResourceManager _sdcResourceManager { get; set; }

		internal static string GetString(string key) {
			return BTUtil.GetStringFromMultipleDictionary(key, _callerResourceManager, _sdcResourceManager);
		}

		internal static void SetLanguage(TxtResourceManager master, string langCode) {
			_callerResourceManager = master;
			// Caricare gli altri dizionari
			_sdcResourceManager = GetResourceManager(langCode);
		}

        private static TxtResourceManager GetResourceManager(string langCode) {
			// Loads the resource set named from the language code, for example "it" gives
			// "SDC.strings.it", looking in the folder of the running assembly.
			return CalraVia.Core.Resources.LanguageManager.InitLanguage("SDC.Resources", string.Format("SDC.strings.{0}", langCode), langCode, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
		}
	}
}
