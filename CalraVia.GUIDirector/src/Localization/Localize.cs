/*
 * Resolves user-visible texts by key from a device-specific, an application and a common resource
 * manager, all held in static state. GetString looks a key up first in the current device's
 * manager, or in the application manager when no device is set, and then in the common one.
 * InitResManager loads the common and application managers for AppAttributes.Language, and
 * GetString depends on them. TryInitResManager loads both for a new language and commits them only
 * if both load. Device managers are installed when a device is being configured and cleared
 * afterwards.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.GUI.CommonComponents.TelerikComponentLocalization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using Telerik.Windows.Controls;

namespace CalraVia.GUIDirector.Localization
{
    /// <summary>
    /// Gestisce la localizzazione delle GUI. Utilizza le risorse comuni ad ogni programma
    /// e le risorse particolari di ogni singolo programma.
    /// </summary>
    internal static class Localize
    {

        /// <summary>
        /// When not null, this takes the application manager's place as the first dictionary
        /// GetString searches.
        /// </summary>
        private static TxtResourceManager _currentDeviceRM;

        private static TxtResourceManager _commonResManager;
        internal static TxtResourceManager CommonResManager
        {
            get { return _commonResManager; }
            // Setting a non-null manager also installs a Telerik localization manager built from
            // it, so Telerik controls use the same common texts; setting null leaves the previous
            // Telerik manager in place.
            set
            {
                _commonResManager = value;
                if (_commonResManager != null)
                    LocalizationManager.Manager = new TelerikComponentsLocalization(_commonResManager);
            }
        }
        internal static TxtResourceManager ApplicationResourceManager;

        /// <summary>
        /// Maps DeviceTypeIdentifier to TxtResourceManager; it is filled from
        /// AppAttributes.GetDeviceTypeResManagers and read by
        /// SetCurrentDeviceRM(DeviceTypeIdentifier).
        /// </summary>
        internal static Hashtable DeviceTypeResourceManagers { get; set; }


        internal static string GetString(string key)
        {
            // The key is searched in the device manager (or the application manager when none is
            // set) and then in the common manager, so a device text overrides a common text with
            // the same key.
            return BTUtil.GetStringFromMultipleDictionary(key, _currentDeviceRM ?? ApplicationResourceManager, CommonResManager);
        }

        internal static string GetString(string key, string arg0)
        {
            // The localized text is the format string, so a placeholder beyond the supplied
            // arguments makes string.Format throw. Example: the text "Saved to {0}" with "a.prj"
            // gives "Saved to a.prj".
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

        internal static void InitResManager()
        {
            try
            {
                // The catch below rethrows this BTException unchanged, so callers see "no language
                // selected".
                if (string.IsNullOrEmpty(AppAttributes.Language)) throw new BTException("no language selected");

                LogHelper.Log("initializing resources for language {0}", AppAttributes.Language);


                // Both managers load from the folder of the executing assembly; Language "it"
                // gives the base name "GUIDirector.Common.strings.it".
                CommonResManager = LanguageManager.InitLanguage("GUIDirector.Common.Resources"
                    , string.Format("GUIDirector.Common.strings.{0}", AppAttributes.Language)
                    , AppAttributes.Language, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));

                LogHelper.LogTiming("Common Resource Managers correctly initialized....");

                ApplicationResourceManager = LanguageManager.InitLanguage("GUIDirector.Application.Resources"
                    , string.Format("GUIDirector.Application.strings.{0}", AppAttributes.Language)
                    , AppAttributes.Language, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));

                LogHelper.LogTiming("Application Resource Managers correctly initialized....");

            }
            catch (Exception ex)
            {
                if (ex is BTException) throw ex;
                // Any other failure becomes a BTException: a fixed English text while either
                // manager is still missing, otherwise the localized
                // "err.UnableInitResourceManager" text.
                if (CommonResManager == null || ApplicationResourceManager == null) throw new BTException("Unable init Resource Manager");

                throw new BTException(Localize.GetString("err.UnableInitResourceManager"));
            }
        }

        internal static bool TryInitResManager(string langCode)
        {
            try
            {
                // Both managers are built into locals first; an exception from either returns
                // false and leaves Language and the current managers untouched.
                TxtResourceManager commonResourceManager = LanguageManager.InitLanguage("GUIDirector.Common.Resources"
                    , string.Format("GUIDirector.Common.strings.{0}", langCode), langCode, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));

                TxtResourceManager applicationResourceManager = LanguageManager.InitLanguage("GUIDirector.Application.Resources"
                    , string.Format("GUIDirector.Application.strings.{0}", langCode), langCode, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));

                // Reached only when both loads succeeded, so the language and its managers change
                // together.
                AppAttributes.Language = langCode;
                CommonResManager = commonResourceManager;
                ApplicationResourceManager = applicationResourceManager;

                return true;
            }
            catch
            {
                return false;
            }
        }

        internal static void SetCurrentDeviceRM(TxtResourceManager rm)
        {
            _currentDeviceRM = rm;
        }

        internal static void SetCurrentDeviceRM(CalraVia.SVM.Model.DeviceTypeIdentifier deviceTypeIdentifier)
        {
            // DeviceTypeResourceManagers must be set before this runs; a type with no entry leaves
            // the current device manager as it was.
            if (DeviceTypeResourceManagers.ContainsKey(deviceTypeIdentifier))
                SetCurrentDeviceRM((TxtResourceManager)DeviceTypeResourceManagers[deviceTypeIdentifier]);
        }


        internal static void ResetCurrentDeviceRM()
        {
            // Afterwards GetString falls back to the application manager.
            _currentDeviceRM = null;
        }

        internal static TxtResourceManager GetCurrentDeviceRM()
        {
            return _currentDeviceRM;
        }
    }
}
