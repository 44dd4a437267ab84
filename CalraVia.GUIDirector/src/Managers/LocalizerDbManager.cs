/*
 * Keeps one lazily created LocalizerManager behind a process-wide instance and forwards package,
 * language, firmware and Unicode-set queries to it, keyed either by a device's IdItem, V and R or
 * by a package id. Callers get the object through GetInstance. Each query calls CreateLocalizer
 * first, so the manager and its logger are built on the first query rather than at construction.
 * The static helpers turn Unicode ranges into a regex character class and build localization
 * folder paths.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using CyneVex;
using CalraVia.Core.Logging;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Localizer.Manager;
using CalraVia.GUIMasterCommon;


namespace CalraVia.GUIDirector.Managers
{
    
    internal class LocalizerDbManager
    {
        /// <summary>
        /// Creation is serialized by _lockObj, so concurrent first calls get the same instance.
        /// </summary>
        internal static LocalizerDbManager GetInstance()
        {
            lock (_lockObj)
            {
                return _instance ?? (_instance = new LocalizerDbManager());
            }
        }

        /// <summary>
        /// Drops the reference without taking the lock. The next GetInstance builds a fresh
        /// instance, whose manager is created again on first use.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        private LocalizerDbManager()
        {
        }

        #region FIELDS

        private static LocalizerDbManager _instance;
        private CalraVia.Localizer.Manager.LocalizerManager _localizerDbAccessMng;

        /// <summary>
        /// Set once CreateLocalizer has built _localizerDbAccessMng and never reset, so the manager
        /// lives as long as this instance.
        /// </summary>
        private bool _locManagerV31Initialized;
        #endregion

        #region METHODS

        /// <summary>
        /// Builds the logger and the manager from the localization packages folder and the AppData
        /// folder; every later call returns at once.
        /// </summary>
        private void CreateLocalizer()
        {
            if (_locManagerV31Initialized) return;

            var mainLogger = new CalraVia.Core.Logging.Logger(LogHelper.GetFolder(), "LocalizerManager", LogHelper.GetLogLevel());
            _localizerDbAccessMng = new CalraVia.Localizer.Manager.LocalizerManager(mainLogger, AppFolderManager.LocalizationPackagesFolder,
                AppFolderManager.GetFolder(FolderTypes.AppDataFolder));

            _locManagerV31Initialized = true;
        }
        #endregion

        #region LOCALIZATION DATABASE

        internal List<LocalizerDatabaseManager.LanguageProperties> GetPossibleLangsForDevice(DeviceAttributes deviceAttributes)
        {
            // A null device gives an empty list here, whereas most other device methods return
            // null, and AskIsDeviceMonoLang returns true.
            if (deviceAttributes == null) return new List<LocalizerDatabaseManager.LanguageProperties>();

            CreateLocalizer();

            var idItem = deviceAttributes.IdItem;
            var fwV = deviceAttributes.V;
            var fwR = deviceAttributes.R;

            return _localizerDbAccessMng.GetLanguages(idItem, fwV, fwR);
        }

        internal List<LocalizerDatabaseManager.LanguageProperties> GetPossibleLangsByPackage(int packageId)
        {
            CreateLocalizer();

            return _localizerDbAccessMng.GetLanguages(packageId);
        }

        internal CatalogueBTPackage GetPackage(int packageId)
        {
            CreateLocalizer();

            return _localizerDbAccessMng.LoadPackage(packageId);
        }


        internal List<CatalogueBTPackage> GetPackagesByLanguage(DeviceAttributes deviceAttributes, string languageCode)
        {
            if (deviceAttributes == null) return null;

            CreateLocalizer();

            return _localizerDbAccessMng.GetPackagesByLanguage(deviceAttributes.IdItem, deviceAttributes.V, deviceAttributes.R, languageCode);
        }

        internal CatalogueBTPackage GetMonoLanguageDefaultPackage(DeviceAttributes deviceAttributes, string languageCode)
        {
            if (deviceAttributes == null) return null;

            CreateLocalizer();

            return _localizerDbAccessMng.GetMonoLanguageDefaultPackage(languageCode, deviceAttributes.IdItem, deviceAttributes.V, deviceAttributes.R);
        }

        /// <summary>
        /// There is no null check: deviceAttributes must be non-null, because its fields are read
        /// directly.
        /// </summary>
        internal List<CatalogueBTPackage> GetPackages(DeviceAttributes deviceAttributes)
        {
            CreateLocalizer();

            return _localizerDbAccessMng.LoadPackage(deviceAttributes.IdItem, deviceAttributes.V, deviceAttributes.R);
        }

        /// <summary>
        /// Returns the first package whose Gl equals gl, or null when none matches or the device is
        /// null.
        /// </summary>
        internal CatalogueBTPackage GetPackageByGl(DeviceAttributes deviceAttributes, int gl)
        {
            if (deviceAttributes == null) return null;

            CreateLocalizer();

            var packageList = GetPackages(deviceAttributes);

            foreach (var package in packageList)
            {
                if (package.Gl != gl) continue;

                return package;
            }

            return null;
        }

        /// <summary>
        /// A result of -1 means no package with that Gl was found.
        /// </summary>
        internal int GetLanguagePackageIdByGl(DeviceAttributes deviceAttributes, int gl)
        {
            var package = GetPackageByGl(deviceAttributes, gl);
            if (package == null) return -1;

            return package.IdPackage;
        }


        /// <summary>
        /// Returns -1 when GetPackage gives null.
        /// </summary>
        internal int GetLangPackGlByIdPackage(int idPackage)
        {
            var package = GetPackage(idPackage);

            if (package == null) return -1;

            return package.Gl;
        }


        internal CatalogueBTFirmware GetLatestFirmware(DeviceAttributes deviceAttributes)
        {
            if (deviceAttributes == null) return null;

            CreateLocalizer();

            return _localizerDbAccessMng.GetLatestFirmware(deviceAttributes.IdItem, deviceAttributes.V, deviceAttributes.R);
        }


        /// <summary>
        /// A null device is treated as mono-language.
        /// </summary>
        internal bool AskIsDeviceMonoLang(DeviceAttributes deviceAttributes)
        {
            if (deviceAttributes == null) return true;

            CreateLocalizer();

            return _localizerDbAccessMng.IsMonoLanguage(deviceAttributes.IdItem, deviceAttributes.V, deviceAttributes.R);
        }

        internal CatalogueBTUnicodeSet GetUnicodeSetByPackageId(int idPackage)
        {
            CreateLocalizer();

            return _localizerDbAccessMng.GetUnicodeSetByPackageId(idPackage);
        }

        internal List<CatalogueBTFile> GetFilesByIdPackage(int idPackage)
        {
            CreateLocalizer();

            return _localizerDbAccessMng.GetFilesByIdPackage(idPackage);
        }

        internal static string ConvertUniRangesToRegExpr(List<CatalogueBTUnicodeRange> unicodeRanges)
        {
            StringBuilder regExprBuilder = new StringBuilder();
            int length = 0;

            foreach (CatalogueBTUnicodeRange range in unicodeRanges)
            {
                string min = range.Min;
                string max = range.Min == range.Max ? string.Empty : range.Max;

                if (!min.StartsWith("\\u")) min = "\\u" + min;
                if (!max.StartsWith("\\u") && max != string.Empty) max = "\\u" + max;
                if (max != string.Empty) max = "-" + max;

                if (length > 0) regExprBuilder.Append(" ");

                regExprBuilder.Append(min);
                regExprBuilder.Append(max);
                length++;
            }

            return string.Format("[{0}]", regExprBuilder);
        }

        /// <summary>
        /// Builds AppDataFolder\Localization\firmwareId\packId, using firmwareId as given.
        /// </summary>
        internal static string GetExtraFilePathByFirmPack(string firmwareId, string packId)
        {
            return Path.Combine(Path.Combine(AppFolderManager.AppDataFolder, "Localization"),
                Path.Combine(firmwareId, packId));
        }

        internal static string GetExtraFilesPathByPackId(int idItem, int fwV, int fwR, string packId)
        {
            // The firmware folder name is idItem_fwV.fwR, so 120, 2 and 5 give 120_2.5. It sits
            // under the Localization directory of the shared group folder.
            string firmwareId = string.Format("{0}_{1}.{2}", idItem, fwV, fwR);
            return Path.Combine(Path.Combine(Path.Combine(AppFolderManager.CalberixGroupSharedFolder, "Localization"), firmwareId),
                packId);
        }
        #endregion

        #region METHODS

        /// <summary>
        /// Static field initializers run before GetInstance can be called, so the lock object
        /// already exists for the first call.
        /// </summary>
        private static readonly object _lockObj = new object();

        #endregion
    }
}
