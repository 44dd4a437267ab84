/*
 * Holds the application-wide settings as static properties that configuration readers fill and the
 * rest of the GUI reads, together with a registry of device attributes kept in a private list.
 * Devices enter the registry through AddDeviceAttribute, which keeps at most one entry per
 * device-type string. They are read back by type, by catalogue item number, as a copied list or as
 * the first entry. Per-device resource managers depend on call order: Language and the devices
 * must be set before InitResManagers runs, and GetDeviceTypeResManagers reports only the managers
 * that call produced. The application version is kept privately and changed only by
 * SetApplicationVersion.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using CalraVia.Core;
using CalraVia.Core.Resources;
using CalraVia.GUIDirector;
using CalraVia.GUIDirector.Utilities;
using CalraVia.SVM.Model;
using CalraVia.UpdateChecker.Model;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// The state of the running application: what appParams.xml and app.ini define (filled by AppParamsHelper,
    /// AppParamsParser and IniHelper), the devices of the product and what the user chose since the start.
    /// </summary>
    internal static class AppAttributes
    {
        /// <summary>File extension of the extra archives of a project.</summary>
        private const string ExtraExtension = "xtz";
        /// <summary>File extension of a project file.</summary>
        private const string ClassicProjectExtension = ".prj";

        /// <summary>
        /// Registry of device attributes in insertion order; AddDeviceAttribute keeps it to one
        /// entry per DeviceType.DeviceType string, and index 0 is what FirstDeviceAttributes
        /// returns.
        /// </summary>
        private static readonly List<DeviceAttributes> _devices = new List<DeviceAttributes>();
        /// <summary>
        /// Stays 0.0.0 until SetApplicationVersion runs, so anything that reads the version before
        /// then sees 0.0.0.
        /// </summary>
        private static Version _applicationVersion = new Version(0, 0, 0);

        /// <summary>
        /// Defaults applied once, before the class is first used: an empty module-location list,
        /// automatic updates on, init library 0 and connection manager "0". ExtraPassword starts
        /// from a built-in value that a later assignment can replace.
        /// </summary>
        static AppAttributes()
        {
            DependentModulesLocation = new List<string>();
            AutomaticUpdateEnabled = true;
            ExtraPassword = "btxtrpsw";
            InitLibrary = 0;
            ConnectionManager = "0";
        }

        #region application (appParams/application, guiMaster, svm, lastVersionInfo)
        internal static string SoftwareFriendlyName { get; set; }
        internal static string Brand { get; set; }
        internal static string Link { get; set; }
        internal static int CfgInitializer { get; set; }
        internal static string AppContext { get; set; }
        /// <summary>
        /// The setter is private, so the list instance never changes; callers fill the existing
        /// list instead of replacing it.
        /// </summary>
        internal static List<string> DependentModulesLocation { get; private set; }
        internal static string ProtocolManagerConfPath { get; set; }
        internal static string ManagedProtocolProviderId { get; set; }
        internal static AppType ApplicationType { get; set; }
        internal static GuiMasterVisualMode VisualMode { get; set; }
        internal static string ImagePath { get; set; }
        internal static string MenuKey { get; set; }
        internal static string ConfigurationMenuKey { get; set; }
        internal static string ConnectionManager { get; set; }
        internal static string GuiMasterXmlFileName { get; set; }
        internal static string PlantManagerXmlFileName { get; set; }
        internal static bool ValidityManagerPresent { get; set; }
        internal static bool IsValidationBased { get; set; }
        internal static string PlantRulesXml { get; set; }
        internal static string MultiProjectValidationXml { get; set; }
        internal static string UpdateServerPath { get; set; }
        internal static string UpdateCheckXmlFileName { get; set; }
        internal static bool AutomaticUpdateEnabled { get; set; }
        internal static Status SoftwareStatus { get; set; }
        internal static Stage SoftwareStage { get; set; }
        internal static bool TextID { get; set; }
        internal static string DictOwnerIdDescriptionKey { get; set; }
        internal static bool UseTestDevices { get; set; }
        internal static bool IsSimulation { get; set; }
        #endregion

        #region old project formats (appParams/director)
        internal static string CreatorSwNamePath { get; set; }
        internal static string CreatorSwVerSwPath { get; set; }
        internal static string ProjectAddressBookNamePath { get; set; }
        internal static string ProjectParameterUIDPath { get; set; }
        internal static string ProjectAddressBookUIDPath { get; set; }
        internal static string ProjectPlantTypePath { get; set; }
        internal static string ProjectCallingModePath { get; set; }
        #endregion

        #region databases (appParams/db, application/localizerDb)
        internal static bool IsDbBasedApplication { get; set; }
        internal static string ConnectionName { get; set; }
        internal static string ConnectionStr { get; set; }
        internal static string Provider { get; set; }
        internal static string Class { get; set; }
        internal static string ProviderMetaDataKey { get; set; }
        internal static string DatabaseVersion { get; set; }
        internal static string DBCataloguePath { get; set; }
        internal static string DBPrjPath { get; set; }
        internal static string DBPrj2Path { get; set; }
        internal static string PathWorking { get; set; }
        internal static string PathWorking2 { get; set; }
        internal static string LocDbName { get; set; }
        internal static string RestoreLocDbName { get; set; }
        internal static string DbLocPwd { get; set; }
        #endregion

        #region projects and extras
        /// <summary>Extension of the extra archives (.xtz) in a project.</summary>
        internal static string Extension { get { return ExtraExtension; } }
        /// <summary>Password of the extra archives, the one that the protocol helper writes them with.</summary>
        internal static string ExtraPassword { get; set; }
        /// <summary>Password of the project archive (.prj).</summary>
        internal static string ProjectPassword { get; set; }
        internal static string TimeZone { get; set; }
        #endregion

        #region user's choices (app.ini, language packs, PowerControl station)
        internal static string Language { get; set; }
        /// <summary>
        /// Null means no login value is set; PrintParametersToFile in AppController treats null as
        /// 0.
        /// </summary>
        internal static int? Login { get; set; }
        /// <summary>
        /// Starts at 0. The specific-behavior event "setInitLibrary" overwrites it only while
        /// IsInitLibraryUserSelected is false, so a user's choice wins over the behavior's.
        /// </summary>
        internal static int? InitLibrary { get; set; }
        internal static bool IsInitLibraryUserSelected { get; set; }
        internal static List<int> ID_HWs { get; set; }
        internal static bool FirmwareUpdEnabled { get; set; }
        internal static int ForceDisabledUpdFRW { get; set; }
        internal static bool MonitoringEnabled { get; set; }
        internal static List<string> LocalizatorRegExps { get; set; }
        internal static string LanguageGroup { get; set; }
        internal static string LanguagePackageId { get; set; }
        internal static string LangGroupVV { get; set; }
        internal static string LangGroupRR { get; set; }
        internal static string LangGroupBB { get; set; }
        internal static string LanguageNum { get; set; }
        #endregion

        internal static Version GetApplicationVersion()
        {
            return _applicationVersion;
        }

        /// <summary>
        /// Each part goes through int.Parse, so a null, non-numeric or out-of-range string throws
        /// and the stored version is left unchanged; a negative number makes the Version
        /// constructor throw. Example: "3", "2", "15" gives 3.2.15.
        /// </summary>
        internal static void SetApplicationVersion(string major, string minor, string build)
        {
            _applicationVersion = new Version(int.Parse(major), int.Parse(minor), int.Parse(build));
        }

        internal static bool IsMonoConfigurator()
        {
            // Any AppType other than MonoConfigurator returns false.
            return ApplicationType == AppType.MonoConfigurator;
        }

        #region devices (appParams/devices)
        internal static DeviceAttributes FirstDeviceAttributes
        {
            // Null when no device has been added; mono-configurator start-up in AppController
            // takes this entry as the device to configure.
            get { return _devices.Count == 0 ? null : _devices[0]; }
        }

        internal static void AddDeviceAttribute(string deviceId, DeviceAttributes deviceAttributes)
        {
            // Any entry whose device-type string equals deviceId is removed first and the new one
            // is appended. Replacing a device therefore moves it to the end of the list, which can
            // change the entry that FirstDeviceAttributes returns.
            _devices.RemoveAll(d => d.DeviceType.DeviceType == deviceId);
            _devices.Add(deviceAttributes);
        }

        internal static DeviceAttributes GetDeviceAttribute(string deviceId)
        {
            // List.Find returns the first match, or null when no entry has that device-type
            // string.
            return _devices.Find(d => d.DeviceType.DeviceType == deviceId);
        }

        internal static DeviceAttributes GetDeviceAttributesByIdItem(int idItem)
        {
            // Null when no device has that catalogue item number; if several share it, the
            // earliest in the list wins.
            return _devices.Find(d => d.IdItem == idItem);
        }

        internal static List<DeviceAttributes> GetDeviceAttributes()
        {
            // A new list is returned, so callers can add or remove entries without touching the
            // registry; the DeviceAttributes objects in it are still the registry's own.
            return new List<DeviceAttributes>(_devices);
        }

        /// <summary>
        /// Splits a device id "item_vv_rr" (the catalogue item and the firmware version and release that it names)
        /// into its numbers; a part that is missing or not a number is 0.
        /// </summary>
        internal static void ParseDeviceId(string deviceId, out int idItem, out int v, out int r)
        {
            // A null id is treated as empty, which splits into one empty part and gives 0, 0, 0.
            // Example: "1234_2_7" gives 1234, 2 and 7; "1234_x" gives 1234, 0 and 0; parts after
            // the third are ignored.
            string[] parts = (deviceId ?? string.Empty).Split('_');
            idItem = ParsePart(parts, 0);
            v = ParsePart(parts, 1);
            r = ParsePart(parts, 2);
        }

        private static int ParsePart(string[] parts, int index)
        {
            int value;
            // The index check covers ids with fewer than three parts; TryParse turns text, empty
            // parts and values beyond Int32 into 0 instead of throwing.
            return index < parts.Length && int.TryParse(parts[index], out value) ? value : 0;
        }

        /// <summary>The resource texts of each device, in the current language, from its resources folder.</summary>
        internal static void InitResManagers()
        {
            // Needs Language to be set. Run it again after a language change, as
            // AppController.ChangeLanguage does, to rebuild every device's manager.
            foreach (DeviceAttributes device in _devices)
            {
                string folder = device.StaticResourcesFolder;
                // Example: FolderName "DevA" and Language "en" give the base name
                // "DevA.strings.en", looked up as "DevA.strings.en.resources" under
                // "DevA.Resources" in the device's static resources folder.
                string baseName = string.Format("{0}.strings.{1}", device.FolderName, Language);
                // A device without a resource file for the language gets a null manager rather
                // than an exception, and GetDeviceTypeResManagers then leaves it out.
                device.ResManager = LanguageManager.ContainsResource(device.FolderName + ".Resources", baseName + ".resources", folder)
                    ? LanguageManager.InitLanguage(device.FolderName + ".Resources", baseName, Language, folder)
                    : null;
            }
        }

        internal static Hashtable GetDeviceTypeResManagers()
        {
            var resManagers = new Hashtable();
            // Keyed by DeviceType. Devices with no manager are skipped, and if two devices share a
            // DeviceType, the later one's manager overwrites the earlier one.
            foreach (DeviceAttributes device in _devices)
                if (device.ResManager != null)
                    resManagers[device.DeviceType] = device.ResManager;
            return resManagers;
        }

        /// <summary>The SVM rules file of each device that names one, in the device's folder.</summary>
        internal static Dictionary<DeviceTypeIdentifier, string> GetDeviceTypeRules()
        {
            var rules = new Dictionary<DeviceTypeIdentifier, string>();
            // Devices with a null or empty SvmXmlFileName are skipped. The path is the device
            // folder joined with the file name, and a later device with the same DeviceType
            // replaces the earlier entry.
            foreach (DeviceAttributes device in _devices)
                if (!string.IsNullOrEmpty(device.SvmXmlFileName))
                    rules[device.DeviceType] = Path.Combine(device.DeviceFolder, device.SvmXmlFileName);
            return rules;
        }

        /// <summary>Brings the protocol information of every device up to the user's current choices.</summary>
        internal static void UpdateProtocolInformationsOnDeviceAttributes()
        {
            // Devices without protocol information are skipped.
            foreach (DeviceAttributes device in _devices)
                if (device.ProtocolInformations != null)
                    device.ProtocolInformations.Update();
        }
        #endregion

        internal static bool IsClassicProjectExtension(string fileName)
        {
            // Compares only the last extension and ignores case: "plant.PRJ" matches, while
            // "plant.prj.bak" and a name without an extension do not.
            return string.Equals(Path.GetExtension(fileName), ClassicProjectExtension, StringComparison.OrdinalIgnoreCase);
        }

        internal static string AssignClassicExtensionToProject(string fileName)
        {
            // Path.ChangeExtension replaces the last extension or adds one: "plant.xtz" becomes
            // "plant.prj", "plant" becomes "plant.prj", and a null name stays null.
            return Path.ChangeExtension(fileName, ClassicProjectExtension);
        }
    }
}
