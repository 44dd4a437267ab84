/*
 * Wraps one shared Ini object from AMS.Profile that reads and writes a user settings file.
 * CreateIni must run first, because every other method calls through _iniUser and fails with a
 * null reference before it is set. Named helpers fix the section and entry pairs for language, log
 * level and working-session mode. The generic GetValue, SetValue and HasEntry overloads accept any
 * section and entry.
 */
using AMS.Profile;

namespace CalraVia.GUIMasterCommon
{
    public class IniFileManager
    {
        #region Private Static Member Variables ...
        
        /// <summary>
        /// Section and entry pairs: Localization/Language, Log/level and Modbus/WorkingSessionMode.
        /// </summary>
        private const string localizationSection = "Localization";
        private const string languageEntry = "Language";
        private const string logSection = "Log";
        private const string logLevelEntry = "level";
        private const string modbusSection = "Modbus";
        private const string workingSessionEntry = "WorkingSessionMode";
        /// <summary>
        /// Replaced on each CreateIni call, so later calls work on the most recently opened file.
        /// </summary>
        private static Ini _iniUser;

        #endregion

        #region Public Properties ...

        public static Ini IniUser
        {
            get { return _iniUser; }
        }

        #endregion

        #region Public Methods ...

        public static void CreateIni(string path)
        {
            // Repoints every static accessor to the file at path.
            _iniUser = new Ini(path);
        }

        public static void SetLanguage(string val)
        {
            SetValue(localizationSection, languageEntry, val);
        }

        public static string GetLanguage()
        {
            return GetValue(localizationSection, languageEntry);
        }
        
        public static bool DoesLanguageExist()
        {
            return HasEntry(localizationSection, languageEntry);
        }

        public static void SetLogLevel(string val)
        {
            SetValue(logSection, logLevelEntry, val);
        }

        public static string GetLogLevel()
        {
            return GetValue(logSection, logLevelEntry);
        }

        public static bool DoesLogLevelExist()
        {
            return HasEntry(logSection, logLevelEntry);
        }

        public static bool DoesWorkingSessionModeExists()
        {
            return HasEntry(modbusSection, workingSessionEntry);
        }

        public static void SetWorkingSessionMode(string value)
        {
            SetValue(modbusSection, workingSessionEntry, value);
        }

        public static string GetWorkingSessioneMode()
        {
            return GetValue(modbusSection, workingSessionEntry);
        }

        public static void SetValue(string section, string entry, string val)
        {
            _iniUser.SetValue(section, entry, val);
        }

        public static string GetValue(string section, string entry)
        {
            // Returns the stored value as text through ToString.
            return _iniUser.GetValue(section, entry).ToString();
        }

        public static bool HasEntry(string section, string entry)
        {
            return _iniUser.HasEntry(section, entry);
        }

        /// <summary>
        /// This overload is chosen when the third argument is a bool, and it returns a bool rather
        /// than text.
        /// </summary>
        public static bool GetValue(string section, string entry, bool defaultValue)
        {
            return _iniUser.GetValue(section, entry, defaultValue);
        }

        public static void SetValue(string section, string entry, bool value)
        {
            _iniUser.SetValue(section, entry, value);
        }

        /// <summary>
        /// C# overload resolution picks the string or bool overload when the value's static type
        /// matches. Any other type comes here.
        /// </summary>
        public static void SetValue(string section, string entry, object value)
        {
            _iniUser.SetValue(section, entry, value);
        }

        #endregion
    }
}
