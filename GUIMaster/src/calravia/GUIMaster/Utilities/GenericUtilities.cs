/*
 * Holds process-wide static state and helpers for the GUI shell: string keys for commands and
 * ribbon groups, localization setup, application attributes read from a hashtable, and the exit
 * confirmation. GetAppAttributes has to run before InitLocalization, because InitCultureList
 * splits AppAttributes.AppLanguages and AskUserCloseApp reads AskUserWhenClosing. InitLocalization
 * fills CultureList, then CultureHT, picks AppLanguage from that list, and only then builds the
 * resource manager that GetString reads. InitApplication stores the validator flag and hands the
 * rest of startup to AppHelper.InitManagers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;
using Janus.Windows.UI;
using calravia.GUIMaster.Localization;
using calravia.GUIMaster.Managers;
using System.Reflection;

namespace calravia.GUIMaster.Utilities
{
    /// <summary>
    /// Declared as an instance class, but every member is static, so all callers share one copy of
    /// the state below.
    /// </summary>
    class GenericUtilities
    {
        /// <summary>
        /// Callers match these values, not the constant names, and a few of them differ from their
        /// names: StartMonitoringKey is "beginMonitoring", FirmwareUpdateKey is "fwUpdate",
        /// UndoChangeKey is "undoChanges".
        /// </summary>
        internal const string NewPrjKey = "newPrj";
        internal const string OpenKey = "openPrj";
        internal const string SavePrjKey = "savePrj";
        internal const string SaveAsPrjKey = "saveAsPrj";
        internal const string ExitKey = "exit";
        internal const string ExitPlantKey = "exitPlant";
        internal const string ExitMatricialKey = "exitMatricial";
        internal const string PasteKey = "paste";
        internal const string CopyKey = "copy";
        internal const string SelectAllKey = "selectAll";
        internal const string DeselectAllKey = "deselectAll";
        internal const string RemoveAllKey = "removeAll";
        internal const string RemoveSelectedKey = "removeSelected";
        internal const string SelectAll2Key = "selectAll2";
        internal const string DeselectAll2Key = "deselectAll2";
        internal const string RemoveAll2Key = "removeAll2";
        internal const string RemoveSelected2Key = "removeSelected2";
        internal const string RemoveKey = "remove";
        internal const string ConfigureKey = "configure";
        internal const string DeviceExportKey = "deviceExport";
        internal const string DownloadKey = "download";
        internal const string UploadKey = "upload";
        internal const string UpdateFrwKey = "updateFrw";
        internal const string RequestInfoKey = "requestInfo";
        internal const string DeviceImportKey = "deviceImport";
        internal const string AboutKey = "about";
        internal const string SupportedVersionsKey = "supportedVersions";
        internal const string NewPlantKey = "newPlant";
        internal const string OpenPlantKey = "openPlant";
        internal const string SavePlantKey = "savePlant";
        internal const string SaveAsPlantKey = "saveAsPlant";
        internal const string CheckUpdatesKey = "checkUpdates";
        internal const string ImportMhzKey = "importMhz";
        internal const string ImportMhzSDCKey = "importMhzSDC";
        internal const string ExportMhzKey = "exportMhz";
        internal const string BackOfficeKey = "backOffice";
        internal const string InitialMenuMatricialKey = "initialMenuMatricial";
        internal const string ImportKey = "import";
        internal const string CsvExportKey = "csvExport";
        internal const string LogKey = "log";
        internal const string TestExecutionKey = "testExecution";
        internal const string NodesVisibilityKey = "nodesVisibility";
        internal const string ChangeDeviceKey = "changeDevice";
        internal const string StartMonitoringKey = "beginMonitoring";
        internal const string StopMonitoringKey = "stopMonitoring";
        internal const string PrintToFileKey = "printToFile";
        internal const string FirmwareUpdateKey = "fwUpdate";
        internal const string SendConfigKey = "sendConfig";
        internal const string SendConfigBtnKey = "sendConfigBtn";
        internal const string DiagnosisKey = "diagnosis";
        internal const string DiagnosisBtnKey = "diagnosisBtn";
        internal const string ScanAutomationKey = "scanAutomation";
        internal const string ScanAutomationBtnKey = "scanAutomationBtn";
        internal const string ScanThermoregulationKey = "scanThermoregulation";
        internal const string ScanThermoregulationBtnKey = "scanThermoregulationBtn";
        internal const string TestKey = "test";
        internal const string RoomsKey = "rooms";
        internal const string AbortKey = "abort";
        internal const string Abort2Key = "abort2";
        internal const string AddressBookKey = "addressBook";
        internal const string LaunchConfigSwKey = "launchConfigSw";
        internal const string DownloadConfigSwKey = "downloadConfigSw";
        //Ribbon control
        internal const string ImportExportMenuGroupKey = "grpImpExp";
        /// <summary>
        /// Group keys share the "grp" prefix, which sets them apart from the single-command keys
        /// above.
        /// </summary>
        internal const string RequestInfoMenuGroupKey = "grpReqInfo";
        internal const string DownloadUploadMenuGroupKey = "grpDwnUpl";
        internal const string FwUpdMenuGroupKey = "grpFwUpd";
        internal const string ToggleViewKey = "toggleView";
        internal const string OrderByMostUsedKey = "orderByMostUsed";
        internal const string NewBusKey = "newBus";
        internal const string RenameBusKey = "renameBus";
        internal const string DeleteBusKey = "deleteBus";

        internal const string NewSystemKey = "newSystem";
        internal const string RenameSystemKey = "renameSystem";
        internal const string DeleteSystemKey = "deleteSystem";

        internal const string ChangeConfigKey = "changeConfig";
        internal const string SetRoomKey = "setRoom";
        internal const string SaveChangesKey = "saveChanges";
        internal const string UndoChangeKey = "undoChanges";

        internal const string NewScanKey = "newScan";
        internal const string ImportDevicesKey = "importDevices";
        internal const string CompareProjectKey = "compareProject";
        internal const string SearchKey = "search";

        /// <summary>
        /// Backing fields for AppLanguage and ThemeParser, whose accessors store and return them
        /// with no checks.
        /// </summary>
        private static string _appLanguage;
        private static BTThemeParser _tp;
        /// <summary>
        /// Stays null until InitLocalization calls InitCultureList, after which it holds one
        /// CultureInfo per entry in AppAttributes.AppLanguages.
        /// </summary>
        internal static List<System.Globalization.CultureInfo> CultureList { get; private set; }
        /// <summary>
        /// Holds the underscore form of a culture name, for example "zh_CN" rather than "zh-CN",
        /// because InitResourceManager builds the resource name "GUIMaster.strings." plus this
        /// value.
        /// </summary>
        internal static string AppLanguage
        {
            get { return _appLanguage; }
            set { _appLanguage = value; }
        }
        /// <summary>
        /// Maps each CultureInfo.Name in hyphen form, such as "zh-CN", to its culture, and stays
        /// null until InitCultureHT runs.
        /// </summary>
        internal static Hashtable CultureHT { get; private set; }
        internal static bool IsValidatorVisible { get; set; }
        internal static bool AskUserWhenClosing { get; set; }
        internal static BTThemeParser ThemeParser
        {
            get { return _tp; }
            set { _tp = value; }
        }
         
        /// <summary>
        /// Sets the validator flag before the managers are created, so code that runs during
        /// InitManagers already sees the new value.
        /// </summary>
        internal static void InitApplication(bool isValidatorVisible, CalraVia.GUIMasterCommon.GuiMasterVisualMode visualMode, string imagePath, GUIMasterComponentManager componentManager)
        {
            IsValidatorVisible = isValidatorVisible;
            AppHelper.InitManagers(visualMode, imagePath, componentManager);
        }
        internal static void InitLocalization()
        {
            // The list must exist before the table, which is built from it, and before the
            // language check on the next line.
            InitCultureList();
            InitCultureHT();
            // Uses the exact UI culture when the list holds it, and otherwise its parent culture.
            // For example, with UI culture "fr-CA" and only "fr" listed, "fr-CA" is not found, so
            // "fr" is used. The parent name is taken without checking the list again. Hyphens then
            // become underscores.
            AppLanguage = (CultureList.Exists(cl => cl.Name == System.Threading.Thread.CurrentThread.CurrentUICulture.Name) ? System.Threading.Thread.CurrentThread.CurrentUICulture.Name : System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.Name).Replace('-', '_');
            InitResourceManager();
        }
        internal static void InitResourceManager()
        {
            // Replaces the shared Localizer resource manager, passing "GUIMaster.Resources", the
            // language-specific resource name, the language, and the folder of the running
            // assembly. Call it again after AppLanguage changes so strings come from the new
            // language.
            Localizer.ResourceManager = LanguageManager.InitLanguage("GUIMaster.Resources", "GUIMaster.strings." + AppLanguage, AppLanguage, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        }
        internal static System.Globalization.CultureInfo GetCulture(string name)
        {
            // A Hashtable lookup of a missing key yields null, and the "as" cast also yields null
            // for a value that is not a CultureInfo, so callers get null rather than an exception.
            // The name must be in hyphen form.
            return CultureHT[name] as System.Globalization.CultureInfo;
        }
        internal static bool CheckLanguageAvailability(string name)
        {
            // Turns hyphens into underscores to match the format of AppLanguages, so "zh-CN" is
            // searched for as "zh_CN". The search is a substring test on the whole comma-separated
            // string.
            return AppAttributes.AppLanguages.Contains(name.Replace('-', '_'));
        }        

        private static void InitCultureList()
        {
            CultureList = new List<System.Globalization.CultureInfo>();
            // Each comma-separated entry has its underscores turned into hyphens before it reaches
            // CultureInfo, so "zh_CN" becomes "zh-CN". A name that .NET does not recognise throws
            // CultureNotFoundException here.
            foreach (string cultureString in AppAttributes.AppLanguages.Split(','))
                CultureList.Add(new System.Globalization.CultureInfo(cultureString.Replace("_", "-")));
        }
        private static void InitCultureHT()
        {
            // Hashtable.Add throws ArgumentException when a name is already present, so a culture
            // listed twice in AppLanguages stops initialization.
            CultureHT = new Hashtable();
            foreach (System.Globalization.CultureInfo culture in CultureList)
                CultureHT.Add(culture.Name, culture);
        }
        
        internal static string GetString(string key)
        {
            // Needs InitResourceManager to have set Localizer.ResourceManager first.
            // ResourceManager.GetString returns null for a key it does not find.
            return Localizer.ResourceManager.GetString(key);
        }

        /// <summary>
        /// Maps a code to its caption in the current UI language. Most cases are two-letter neutral
        /// codes, but Chinese needs the hyphenated "zh-CN" or "zh-TW". Any other code, including
        /// underscore forms such as "zh_CN", returns an empty string.
        /// </summary>
        internal static string GetLanguageNameFromCode(string languageCode)
        {
            switch (languageCode)
            {
                case "el":
                    return Localizer.GetString("mainForm.caption.greek");
                case "hr":
                    return Localizer.GetString("mainForm.caption.croatian");
                case "hu":
                    return Localizer.GetString("mainForm.caption.hungarian");
                case "pl":
                    return Localizer.GetString("mainForm.caption.polish");
                case "ru":
                    return Localizer.GetString("mainForm.caption.russian");
                case "sl":
                    return Localizer.GetString("mainForm.caption.slovenian");
                case "tr":
                    return Localizer.GetString("mainForm.caption.turkish");
                case "it":
                    return Localizer.GetString("mainForm.caption.italian");
                case "fr":
                    return Localizer.GetString("mainForm.caption.french");
                case "en":
                    return Localizer.GetString("mainForm.caption.english");
                case "de":
                    return Localizer.GetString("mainForm.caption.german");
                case "es":
                    return Localizer.GetString("mainForm.caption.spanish");
                case "nl":
                    return Localizer.GetString("mainForm.caption.flemish");
                case "pt":
                    return Localizer.GetString("mainForm.caption.portuguese");
                case "ar":
                    return Localizer.GetString("mainForm.caption.arabic");
                case "zh-CN":
                    return Localizer.GetString("mainForm.caption.simplifiedChinese");
                case "zh-TW":
                    return Localizer.GetString("mainForm.caption.traditionalChinese");
                case "ca":
                    return Localizer.GetString("mainForm.caption.catalan");
                case "eu":
                    return Localizer.GetString("mainForm.caption.basque");
                case "gl":
                    return Localizer.GetString("mainForm.caption.galician");
                default:
                    return string.Empty;
            }
        }

        internal static void GetAppAttributes(Hashtable appAttributesHT)
        {
            // Missing keys give null through these casts, while a value that is not a string
            // throws InvalidCastException.
            AppAttributes.Link = (string)appAttributesHT["link"];
            AppAttributes.Brand = (string)appAttributesHT["brand"];
            AppAttributes.SoftwareFriendlyName = (string)appAttributesHT["softwareFriendlyName"];
            AppAttributes.SoftwareVVRRBB = (string)appAttributesHT["applicationVersion"];
            // SoftwareStage is set only when the key is present, so without it the property keeps
            // whatever value it already had.
            if (appAttributesHT.ContainsKey("softwareStage"))
                AppAttributes.SoftwareStage = appAttributesHT["softwareStage"].ToString();
            AppAttributes.AppLanguages = (string)appAttributesHT["appLanguages"];
            AppAttributes.ImagePath = (string)appAttributesHT["nothingImagePath"];
            AppAttributes.Menu = (string)appAttributesHT["menu"];
            if (appAttributesHT.ContainsKey("connectionManager"))
                AppAttributes.IsConnectionManagerPresent = (string)appAttributesHT["connectionManager"] == "1";
            else
                AppAttributes.IsConnectionManagerPresent = false;
            // The key is required: unboxing a missing entry (null) throws NullReferenceException,
            // and a value that is not a bool throws InvalidCastException.
            AskUserWhenClosing = (bool)appAttributesHT["askUserWhenClosing"];
            // The key is optional and defaults to false, but when present its value must be a
            // boxed bool.
            AppAttributes.ProtocolOperationsDisabled = appAttributesHT.ContainsKey("protocolOpDisabled") ? (bool)appAttributesHT["protocolOpDisabled"] : false;
        }

        /// <summary>
        /// Converts to the Janus three-state type and only ever returns True or False.
        /// </summary>
        internal static InheritableBoolean GetJanusBool(bool value)
        {
            return value ? InheritableBoolean.True : InheritableBoolean.False;
        }

        internal static bool AskUserCloseApp()
        {
            // When closing is not meant to be confirmed, the method allows exit at once and shows
            // no dialog.
            if (!AskUserWhenClosing)
                return true;
            // Uses the friendly name with underscores shown as spaces as the dialog title, so
            // "My_Tool" appears as "My Tool".
            DialogResult res = MessageBox.Show(Localizer.GetString("mainForm.message.confirmExit"), AppAttributes.SoftwareFriendlyName.Replace('_', ' '), MessageBoxButtons.YesNo, MessageBoxIcon.Warning);
            // Only an explicit Yes allows closing, and No returns false so the caller can keep the
            // application open.
            return res == DialogResult.Yes;
        }
    }
}
