/*
 * Wraps IniFileManager access to app.ini in the data folder, with existence checks, getters and
 * setters for the language, log level and show-updates-on-startup entries. ReadIniFile has to run
 * before the other members: it points IniFileManager at the file, writes defaults for a missing
 * language or log level, and then turns logging on through LogHelper when the file asks for a
 * nonzero level.
 */
#region using

using System;
using System.IO;
using CalraVia.GUIMasterCommon;

#endregion using

namespace CalraVia.GUIDirector.Utilities
{
    class IniHelper
    {
        #region utilities

        const String _iniFileName = "app.ini";

        const String _updateCheckerSection = "updateChecker";
        const String _showUpdatesOnStartupKey = "showUpdatesOnStartupKey";

        const String _localizationSection = "Localization";
        const String _languageKey = "Language";

        const String _logSection = "Log";
        const String _logLevelKey = "level";

        internal static void ReadIniFile()
        {
            // The file is set up first so that the HasEntry and SetValue calls below work on this
            // path.
            IniFileManager.CreateIni(Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), _iniFileName));
            // A missing language entry is written as "en" and a missing log level as 0, so both
            // entries exist after this method.
            if (!ExistsLanguageEntry())
                SetLanguage("en");
            if (!ExistsLogLevelEntry())
                SetLogLevel(0);

            // Logging is switched on only while LogHelper still reports level 0, so a level set
            // earlier is kept. For example, an ini level of 2 with LogHelper at 0 calls
            // ActivateLogs(2), and an ini level of 0 does nothing.
            if (LogHelper.GetLogLevel() == 0 && ExistsLogLevelEntry() && GetLogLevel() != 0)
                LogHelper.ActivateLogs(GetLogLevel());
        }

        #region localization

        internal static Boolean ExistsLanguageEntry()
        {
            return IniFileManager.HasEntry(_localizationSection, _languageKey);
        }

        internal static String GetLanguage()
        {
            return IniFileManager.GetValue(_localizationSection, _languageKey);
        }

        internal static void SetLanguage(String language)
        {
            IniFileManager.SetValue(_localizationSection, _languageKey, language);
        }

        #endregion localization

        #region levellog

        internal static Boolean ExistsLogLevelEntry()
        {
            return IniFileManager.HasEntry(_logSection, _logLevelKey);
        }

        internal static Int32 GetLogLevel()
        {
            // Int32.Parse throws FormatException if the stored text is not an integer, and
            // ReadIniFile calls this only after checking ExistsLogLevelEntry.
            return Int32.Parse(IniFileManager.GetValue(_logSection, _logLevelKey));
        }

        internal static void SetLogLevel(Int32 logLevel)
        {
            IniFileManager.SetValue(_logSection, _logLevelKey, (object)logLevel);
        }

        #endregion levellog

        #region updates

        internal static bool ExistsShowUpdatesOnStartupEntry()
        {
            return IniFileManager.HasEntry(_updateCheckerSection, _showUpdatesOnStartupKey);
        }

        internal static bool GetShowUpdatesOnStartup()
        {
            return IniFileManager.GetValue(_updateCheckerSection, _showUpdatesOnStartupKey, true);
        }

        internal static void SetShowUpdatesOnStartup(bool value)
        {
            IniFileManager.SetValue(_updateCheckerSection, _showUpdatesOnStartupKey, value);
        }

        #endregion updates

        #endregion utilities
    }
}
