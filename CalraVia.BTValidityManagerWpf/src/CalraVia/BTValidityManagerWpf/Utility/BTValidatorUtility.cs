/*
 * Static holder for the component's shared services: the master and component resource managers
 * used for text lookup, the logger and the theme parser. These are all set from outside, mostly by
 * ValidityManager. It also builds the error item shown for a project reported as not valid.
 */
using CalraVia.Core;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.Logging;
using CalraVia.GUI.Template.v2;

namespace CalraVia.BTValidityManagerWpf.Utility
{
    class BTValidatorUtility
    {
        #region Properties
        public const string APPLICATION_NAME = "BTValidityManagerWpf";
        /// <summary>
        /// Set by ValidityManager.InitLanguageManager and replaced on each language change.
        /// </summary>
        private static TxtResourceManager _BTValidityManagerResourceManager = null;
        private static TxtResourceManager _master = null;
        private static Logger _myLogger = null;
        private static BTThemeParser _tp = null;
        public static TxtResourceManager BTValidityManagerResourceManager
        {
            get { return BTValidatorUtility._BTValidityManagerResourceManager; }
            set { BTValidatorUtility._BTValidityManagerResourceManager = value; }
        }

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }
        /// <summary>
        /// Looks up the key through BTUtil in both the master and the component dictionaries.
        /// Master and BTValidityManagerResourceManager should therefore be set before the first
        /// text lookup.
        /// </summary>
        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _master, _BTValidityManagerResourceManager);
        }
        #endregion

        #region METODI STATICI

        public static Logger MyLogger
        {
            get { return _myLogger; }
            set { _myLogger = value; }
        }

        /// <summary>
        /// Initialize the validity manager logger
        /// </summary>
        /// <param name="logOutputPath">The output path of the log file</param>
        /// <param name="logLevel">The log level</param>
        public static void InitLogger(string logOutputPath, int logLevel)
        {
            // Replaces any earlier logger and passes APPLICATION_NAME to the new one.
            _myLogger = new Logger(logOutputPath, APPLICATION_NAME, logLevel);
        }

        public static BTThemeParser TP
        {
            get { return BTValidatorUtility._tp; }
            set { BTValidatorUtility._tp = value; }
        }

        #endregion

        public BTValidatorUtility()
        {
        }

        /// <summary>
        /// The text of err.ProjectNotValid is a format string whose {0} receives the project name.
        /// The item has Error severity and RaiseDoubleClick set to false.
        /// </summary>
        internal static ValidityItem GetValidityItemForProjectNotValid(string projectName)
        {
            ValidityItem item = 
                new ValidityItem()
                {
                    ItemValidityDescription = string.Format(BTValidatorUtility.GetString("err.ProjectNotValid"), projectName),
                    RaiseDoubleClick = false, 
                   
                    Severity = Severity.Error
                };
            return item;
        }
    }
}
