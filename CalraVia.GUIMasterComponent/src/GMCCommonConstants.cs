/*
 * Collects the string names that GUI master components and their hosts exchange: constructor
 * parameter names, method keys, event keys, column names and component keys, grouped by the
 * component each group is labelled with. Every field is a const string, so the compiler copies its
 * value into each assembly that uses it. A changed value therefore reaches another assembly only
 * when that assembly is rebuilt. The value, not the constant's name, is what travels at run time,
 * and in several places the two differ. The only code is GetPMKeyByContext, which turns an
 * ApplicationContext into one of the two project-manager keys declared just above it.
 */
using System;

namespace CalraVia.GUIMasterComponent
{
    /// <summary>
    /// Holds only constants and one static method, so nothing here needs an instance; every member
    /// is reached through the class name.
    /// </summary>
    public class GMCCommonConstants
    {

        #region Constructor params
        /// <summary>
        /// Renaming one of these constants is harmless for code that refers to it by name. Changing
        /// its value breaks any code that spells the same text as a literal, and any assembly still
        /// built with the old value.
        /// </summary>
        public const string ThemeParserConstr = "themeParser";
        public const string ResManagerConstr = "resManager";
        public const string PlantDataFlowHelperConstr = "plantDataFlowHelper";
        /// <summary>
        /// SetUpnpSearcherLogMethodParLevel holds the same text, so both names yield the key
        /// logLevel.
        /// </summary>
        public const string LogLevelConstr = "logLevel";
        public const string LoggerConstr = "logger";
        public const string LogPathConstr = "logPath";
        public const string PlantManagerXmlFileNameConstr = "plantManagerXmlFileName";
        /// <summary>
        /// SDCBasePathConstr carries the same value, basePath, so the two names give one identical
        /// string.
        /// </summary>
        public const string BasePathConstr = "basePath";
        public const string DictOwnerIdDescriptionKeyConstr = "dictOwnerIdDescriptionKey";
        public const string LanguageConstr = "language";
        public const string TextIdConstr = "textId";
       
        #endregion Constructor Params

        #region Methods constants
        // generic methods
        public const string GetMainForm = "GetMainForm";

        // SDCGMC
        public const string ChangeLanguageMethod = "ChangeLanguage";
        public const string DisposeMethod = "Dispose";
        public const string ProjectValidatedMethod = "ProjectValidated";
        /// <summary>
        /// The value leaves out the Set prefix that the constant's name carries.
        /// </summary>
        public const string SetGUIControlTabIndexMethod = "GUIControlTabIndex";
        public const string GetSdcComponentsIdMethod = "GetSdcComponentsId";

        public const string SetDataMethod = "setData";
        public const string SetVC3CoreTaskLockMethod = "SetVC3CoreTaskLoc";
        public const string SetVC3CoreTaskUnlockMethod = "SetVC3CoreTaskUnlock";
        public const string UnbindDataMethod = "unbindData";

        public const string SetUpnpSearcherLogMethod = "SetUpnpSearcherLog";
        public const string SetUpnpSearcherLogMethodParLevel = "logLevel";

        public const string OnDeviceDoubleClickEvent = "OnDeviceDoubleClick";

        public const string ForceSaveRequestedEvent = "ForceSaveRequested";

        // DeviceSelectorGMC
        public const string DeviceSelectorCardSizeConstr = "DeviceSelectorCardSize";
        public const string DeviceSelectorConfigurationFileConstr = "DeviceSelectorConfigurationFile";
        public const string DeviceSelectorImageFolderConstr = "DeviceSelectorImageFolder";
        public const string DeviceSelectorMostUsedFileConstr = "DeviceSelectorMostUsedFile";

        // PlantManagerGMC
        public const string PlantManagerConfigurationFileConstr = "ColumnVisibilityFile";
        public const string PlantManagerImageFolderConstr = "PlantManagerImageFolder";

        // XtzProjectManagerGMC
        public const string XtzProjectManagerConfigurationFileConst = "XtzProjectManagerConfFile";

        // GMCFactory
        public const string SDCComponentKey = "sdc";

        // SDCGMC events
        public const string TrySavingRequiredEvent = "TrySavingRequired";
        public const string GetDataForControlEvent = "GetDataForControl";
        public const string GetDataForControlEventParRenderingMode = "renderingMode";
        /// <summary>
        /// GUIMasterComponent.RaiseGMCProjectModifiedEvent sends this event key; its parameters
        /// hold sender, projectXml and modifiedPaths alongside any extra entries the caller
        /// supplied.
        /// </summary>
        public const string ProjectModifiedEvent = "ProjectModified";
        public const string SDCClosedEvent = "sdcClosed";
        public const string SDCMinimizedEvent = "sdcMinimized";
        /// <summary>
        /// This value differs from AskManageLocalizerEvent's value, which ends in Event, so the two
        /// are separate strings.
        /// </summary>
        public const string AskManageLocalizer = "askManageLocalizer";
        /// <summary>
        /// GUIMasterComponent.RaiseGMCProjectResxModifiedEvent sends this event key with a
        /// parameter dictionary that holds only sender.
        /// </summary>
        public const string ProjectResxModifiedEvent = "projectResxModified";

        // SDCGMC localization events
        public const string CreateLocalizerEvent = "createLocalizerEvent";
        public const string AskManageLocalizerEvent = "askManageLocalizerEvent";
        public const string AskIsLocalizerMonoLangEvent = "askIsLocalizerMonoLangEvent";
        public const string GetPossibleLangsForDeviceEvent = "getPossibleLangsForDeviceEvent";
        public const string GetCurrentDeviceLangCodeEvent = "getCurrentDeviceLangCodeEvent";
        public const string GetCurrentDeviceDefaultLangPackCodeEvent = "getCurrentDeviceDefaultLangPackCodeEvent";
        public const string SetCurrentDeviceLangCodeEvent = "setCurrentDeviceLangCodeEvent";
        public const string IsCurrentDeviceSettedEvent = "isCurrentDeviceSettedEvent";
        public const string GetPackagesByLangEvent = "getPackagesByLangEvent";
        public const string ChangeLocalizationEvent = "changeLocalizationEvent";
        public const string GetManageLocalizationEvent = "getManageLocalizationEvent";
        /// <summary>
        /// Unlike the other values in this localization group, this value and the next one do not
        /// end in Event.
        /// </summary>
        public const string GetLangPackIdEvent = "getLangPackId";
        public const string GetLangPackGlEvent = "getLangPackGl";

        public const string GetLeafDescriptionMappingMethod = "GetLeafDescriptionMapping";
        public const string ResetNodeStyleToDefaultMethod = "ResetNodeStyleToDefault";
        public const string StopComponentsMethod = "StopComponents";
        public const string SetMhzFileNameMethod = "SetMhzFileName";
        public const string SetWorkingFolderMethod = "SetWorkingFolder";
        public const string StartComponentsMethod = "StartComponents";
        public const string ProjectSavedMethod = "ProjectSaved";

        // GUIXMLExchange methods
        public const string ExportCSVMethod = "ExportCSV";

        // ValidityManager methods
        public const string UpdateValuesMethod = "UpdateValues";
        public const string GetCustomErrorsMethod = "GetCustomErrors";

        // ValidityManager events
        public const string ValidityItemDoubleClickMethod = "ValidityItemDoubleClick";

        // SDCGMC methods
        public const string SetProjectXmlMethod = "SetProjectXml";
        public const string Set61KOSysAddressMethod = "Set61KOSysAddress";
        public const string Reset61KOSysAddressMethod = "Reset61KOSysAddress";
        public const string StartWaitMethod = "StartWait";
        public const string ShowMethod = "Show";
        public const string HideMethod = "Hide";
        public const string EndWaitMethod = "EndWait";
        public const string SetGuiItemsStatusMethod = "SetGuiItemsStatus";
        public const string ProjectSavingMethod = "ProjectSaving";
        /// <summary>
        /// The value capitalises the D (ReDraw), unlike the constant's name.
        /// </summary>
        public const string RedrawMethod = "ReDraw";
        public const string GoToStepMethod = "GoToStep";
        public const string InitComponentsMethod = "InitComponents";
        /// <summary>
        /// This value is camelCase while its neighbours in this group are PascalCase, so it has to
        /// be copied exactly as written.
        /// </summary>
        public const string RetrieveWritableParametersMethod = "retrieveWritableParameters";
        public const string StartUpdatesMethod = "StartUpdates";
        public const string StopUpdatesMethod = "StopUpdates";

        // Standalone CLL (WizardManager) methods
        public const string SetIdItemMethod = "SetIdItem";
        public const string SetLocalizationStringsMethod = "SetLocalizationStrings";
        public const string HideButtonsRowMethod = "HideButtonsRow";

        // Standalone CLL (WizardManager) properties
        public const string LocalizationStringsProperty = "LocalizationStrings";

        // SDCGUIMasterControlManager
        public const string SDCBasePathConstr = "basePath";
        public const string SDCWorkingFolderConstr = "workingFolder";
        public const string SDCXmlFileNameConstr = "sdcXmlFileName";
        public const string SDCCurrentDeviceRMConstr = "currentDeviceRM";

        // UpnpSearcherGMC
        public const string UPNPSearcherComponentKey = "upnpSearcher";
        public const string UPNPSearcherConfigurationFileConstr = "UPNPSearcherConfigurationFile";

        // ValidityManagerGMC
        public const string ValidationCompletedEvent = "ValidationCompleted";

        // UPNPSearcherGMC
        public const string NetworkSearchMethod = "NetworkSearch";

        // VC3CoreGMC
        public const string SetGUIControlValidationMethod = "SetGUIControlValidation";
        public const string UseTestDevicesEventKey = "UseTestDevices";
        public const string UseTestDevicesEventParKey = "UseTestDevicesPar";
        /// <summary>
        /// The next key, plantManager3, differs from this one only by its trailing digit.
        /// </summary>
        public const string PlantManagerComponentKey = "plantManager";
        public const string PlantManager3ComponentKey = "plantManager3";

        // DeviceSelectorGMC events
        public const string OnDeviceSelectionChangedEvent = "OnDeviceSelectionChanged";
        public const string OnDevicePropertyChangedEvent = "OnDevicePropertyChanged";
        public const string OnProjectNameChangedEvent = "OnProjectNameChanged";
        public const string DeviceSelectionChangedEvent = "DeviceSelectionChanged";
        public const string DevicePropertyChangedEvent = "DevicePropertyChanged";
        public const string DeviceNameChangedEvent = "DeviceNameChanged";
        public const string ProjectNameChangedEvent = "ProjectNameChanged";

        // DeviceSelectorGMC methods
        public const string UpdateDeviceNameMethod = "UpdateDeviceName";
        public const string SetDeviceNameMethod = "SetDeviceName";
        public const string SelectAllMethod = "SelectAll";
        public const string UpdateDeviceProjectNameMethod = "UpdateDeviceProjectName";
        public const string SetDeviceValidityMethod = "SetDeviceValidity";
        public const string SetProjectNameMethod = "SetProjectName";
        public const string SetExtConfSwMethod = "SetExtConfSw";
        public const string SetFirmwareUpdateOnlyMethod = "SetFirmwareUpdateOnly";
        public const string AddDevicesMethod = "AddDevices";
        public const string ClearDevicesMethod = "ClearDevices";
        public const string AddDeviceMethod = "AddDevice";
        public const string SetItemsSourceMethod = "SetItemsSource";
        public const string GetBaseDeviceMethod = "GetBaseDevice";
        public const string RemoveDeviceMethod = "RemoveDevice";
        public const string RemoveSelectedDevicesMethod = "RemoveSelectedDevices";
        /// <summary>
        /// This value differs from the next one only by the final s, so the singular and plural
        /// lookups are easy to swap by mistake.
        /// </summary>
        public const string GetSelectedDeviceGuidMethod = "GetSelectedDeviceGuid";
        public const string GetSelectedDeviceGuidsMethod = "GetSelectedDeviceGuids";
        public const string GetSelectedDevicesMethod = "GetSelectedDevices";
        public const string GetDeviceMethod = "GetDevice";
        public const string UpdateDeviceMethod = "UpdateDevice";

        public const string DeviceListChangedEvent = "DeviceListChanged";
        public const string RemoveAllDeviceMethod = "RemoveAllDevice";
        public const string SelectDeviceMethod = "SelectDevice";
        public const string SetConnectionStateMethod = "SetConnectionState";

        // VC Action execution methods
        public const string DoSendConfigOnSelectedDevicesMethod = "doSendConfigOnSelectedDevices";
        public const string DoSendConfigOnEveryDevicesMethod = "doSendConfigOnEveryDevices";
        public const string DoSendConfigBtnOnSelectedDevicesMethod = "doSendConfigBtnOnSelectedDevices";
        public const string DoDiagnosisOnSelectedDevicesMethod = "doDiagnosisOnSelectedDevices";
        public const string DoDiagnosisBtnOnSelectedDevicesMethod = "doDiagnosisBtnOnSelectedDevices";
        public const string DoTestActuatorOnSelectedDevicesMethod = "doTestActuatorOnSelectedDevices";

        // VC "notify" methods
        public const string NotifyVC3CoreEndOperationMethod = "notifyVC3CoreEndOperation";
        public const string NotifySelectedDevicesErrorMethod = "notifySelectedDevicesError";


        // PlantManagerGMC (inherited by DeviceSelectorGMC and XtzProjectManager) events
        public const string SelectedDevicesOperationProgressEvent = "SelectedDevicesOperationProgress";
        public const string SelectedDevicesOperationEndedEvent = "SelectedDevicesOperationEnded";
        public const string CheckSwInstallationRequiredEvent = "CheckSwInstallationRequired";
        public const string DownloadConfigurationSoftwareRequiredEvent = "DownloadConfigurationSoftwareRequired";
        public const string LaunchConfigurationSoftwareRequiredEvent = "LaunchConfigurationSoftwareRequired";
        public const string DeviceConfigurationRequiredEvent = "DeviceConfigurationRequired";
        public const string DeviceExportationRequiredEvent = "DeviceExportationRequired";
        public const string DeviceImportationRequiredEvent = "DeviceImportationRequired";

        // PlantManagerGMC CommonField, that will be used to populate the PlantManagerView columns' visibility
        // Some names has the "PM" prefix, because the constants value have to be different from DPFHPlantField!
        public const string PMIpAddressColumnUniqueName = "ipAddress";
        public const string PMMacAddressColumnUniqueName = "macAddress";
        /// <summary>
        /// The value is plural, firmwareVersions, while the constant's name is singular.
        /// </summary>
        public const string PMFirmwareVersionColumnUniqueName = "firmwareVersions";
        public const string PMPasswordOpenColumnUniqueName = "passwordOpen";
        public const string PMProjectNameColumnUniqueName = "projectName";

        // ValidityManagerGMC component key
        public const string ValidityManagerComponentKey = "validityManager";

        // ValidityManagerGMC events
        public const string VMValidityItemDoubleClickEvent = "VMValidityItemDoubleClick";
        public const string VMValidityItemStepEnabled = "VMValidityItemStepEnabled";

        // ValidityManagerGMC methods
        public const string SetActiveConfigurationMethod = "SetActiveConfiguration";
        public const string SetProjectNameWithErrorsMethod = "SetProjectNameWithErrors";
        public const string UpdateForLoggingMethod = "UpdateForLogging";
        public const string SetGuidMethod = "SetGuid";
        public const string SetOwnerIdsMethod = "SetOwnerIds";
        public const string UpdVMInterface = "updVMInterface";

        // Validity Manager input parameter names, needed for elements locator
        public const string ComponentToTestKey = "componentToTest";
        public const string VMSetValidityStatus = "VMSetValidityStatus";
        #endregion Methods constants

        #region DeviceSelectorGMC
        public const string DeviceSelectorComponentKey = "deviceSelector";

        // component methods
        public const string GetTemplateMethod = "getTemplate";
        /// <summary>
        /// AddMostUsedDevices and AddMostUsedDevicesMethod carry the same value, so either name
        /// gives the identical key.
        /// </summary>
        public const string AddMostUsedDevices = "addMostUsedDevices";
        public const string AddMostUsedDevicesMethod = "addMostUsedDevices";
        #endregion DeviceSelectorGMC

        #region KeyOConfigGMC
        // componentKey
        public const string KeyOConfigComponentKey = "keyOConfig";

        // Constructor params
        public const string KeyOConfigImageFolderConstr = "keyOConfigImageFolder";
        /// <summary>
        /// This value starts with an uppercase K while the image-folder value above it starts
        /// lowercase, so each must be spelled exactly as given.
        /// </summary>
        public const string KeyOConfigConfigurationFileConstr = "KeyOConfigConfigurationFile";

        #region Events
        public const string DeviceUpdatedEvent = "deviceUpdated";
        public const string DeviceModificationStateChangedEvent = "deviceModificationStateChanged";
        #endregion Events

        #region Methods
        public const string UpdateSelectedKeyObjectMethod = "UpdateSelectedKeyObject";
        public const string ShowRoomsWindowMethod = "ShowRoomsWindow";
        public const string ForceSaveMethod = "ForceSave";
        public const string ToggleViewMethod = "ToggleView";
        public const string OrderByMostUsedMethod = "OrderByMostUsed";
        public const string ChangeConfigModeMethod = "ChangeConfigMode";
        public const string SetRoomMethod = "SetRoom";
        public const string SaveMethod = "Save";
        public const string UndoChangeMethod = "UndoChange";
        public const string UpdateAfterBusChangeMethod = "UpdateAfterBusChange";
        public const string ResetBypassFlagsMethod = "ResetBypassFlags";


        #endregion Methods
        #endregion KeyOConfigGMC

        #region ProjectViewGMC
        // componentKey
        public const string ProjectViewComponentKey = "projectView";

        // Constructor params
        public const string ProjectViewImageFolderConstr = "projectViewImageFolder";
        public const string ProjectViewConfigurationFileConstr = "projectViewConfigurationFile";

        #region Events
        public const string ItemSelectedEvent = "itemSelected";
        public const string PlantUpdatedEvent = "plantUpdated";
        #endregion Events

        #region Methods

        public const string SetPlantGuidMethod = "setPlantGuid";
        public const string UpdateManuallyMethod = "updateManually";

        /// <summary>
        /// These values use add rather than new, so NewBusMethod travels as addBus and
        /// NewSystemMethod as addSystem.
        /// </summary>
        public const string NewBusMethod = "addBus";
        public const string DeleteBusMethod = "deleteBus";
        public const string RenameBusMethod = "renameBus";

        public const string NewSystemMethod = "addSystem";
        public const string RenameSystemMethod = "renameSystem";
        public const string DeleteSystemMethod = "deleteSystem";
        #endregion Methods

        #endregion ProjectViewGMC

        #region ClientsTabGMC
        // componentKey
        public const string BackOfficeComponentKey = "BackOffice";

        // Constructor params
        public const string BackOfficeConnString = "BackOfficeConnectionString";

        #region Events
        /// <summary>
        /// This close-event value ends in Event, while the log-updated value below does not.
        /// </summary>
        public const string BackOfficeCloseEvent = "BackOfficeCloseEvent";
        public const string BackOfficeLogUpdatedEvent = "BackOfficeLogUpdated";
        public const string BackOfficeLogUpdatedEventLevelPar = "BackOfficeLogUpdatedLevelPar";
        #endregion Events

        #region Methods
        /// <summary>
        /// These two values carry no BackOffice prefix, unlike the constants' names.
        /// </summary>
        public const string SetBackOfficePwdMethod = "SetPwd";
        public const string IsBackOfficeProfileSettedMethod = "IsProfileSetted";
        #endregion Methods
        #endregion ClientsTabGMC

        #region AddressBook
        // componentKey
        public const string AddressBookComponentKey = "AddressBook";
        #region Events
        public const string AddressBookCloseEvent = "AddressBookCloseEvent";
        #endregion Events
        #endregion AddressBook

        #region SCS Scanner
        /// <summary>
        /// Holds the component key for the scanner, although its name ends in Key rather than
        /// ComponentKey.
        /// </summary>
        public const string SCSScannerKey = "scsScanner";
        // Constructor params
        public const string SCSScannerImageFolderConstr = "SCSScannerImageFolder";
        public const string SCSScannerConfigurationFileConstr = "SCSScannerConfigurationFile";
       
        // Events
        public const string SCSScannerImportDevicesEvent = "SCSScannerImportDevices";
        public const string SCSScannerResetRequiredEvent = "SCSScannerResetRequired";

        // Methods
        public const string SCSScannerScanPlantMethod = "SCSScannerScanPlant";
        /// <summary>
        /// This value is the same text as SCSScannerImportDevicesEvent, so the event and the method
        /// share one string.
        /// </summary>
        public const string SCSScannerImportDevicesMethod = "SCSScannerImportDevices";
        public const string SCSScannerCompareMethod = "SCSScannerCompare";
        public const string SCSScannerScanAutomationMethod = "SCSScannerScanAutomation";
        public const string SCSScannerScanThermoregulationMethod = "SCSScannerScanThermoregulation";
        public const string SCSScannerScanEnergyManagementMethod = "SCSScannerScanEnergyManagement";
        public const string SCSScannerScanAutomationBtnMethod = "SCSScannerScanAutomationBtn";
        public const string SCSScannerScanThermoregulationBtnMethod = "SCSScannerScanThermoregulationBtn";
        public const string SCSScannerScanEnergyManagementBtnMethod = "SCSScannerScanEnergyManagementBtn";
        public const string SCSScannerRemoveDeviceMethod = "SCSScannerRemoveDevice";
        public const string SCSScannerCompareProjectsMethod = "SCSScannerCompareProjects";
        public const string SCSScannerNotifyEndScanMethod = "SCSScannerNotifyEndScan";
        public const string SCSScannerStartRotatingBarMethod = "SCSScannerStartRotatingBar";
        public const string SCSScannerStopRotatingBarMethod = "SCSScannerStopRotatingBar";
        /// <summary>
        /// The start and stop progress-wait values contain a Safe infix that the constant names
        /// lack.
        /// </summary>
        public const string SCSScannerStartProgressWaitMethod = "SCSScannerSafeStartProgressWait";
        public const string SCSScannerStopProgressWaitMethod = "SCSScannerSafeStopProgressWait";
        /// <summary>
        /// This value has no SCSScanner prefix, unlike the other values in the scanner group.
        /// </summary>
        public const string SCSScannerReportProgressMethod = "SafeReportProgress";

        #endregion SCS Scanner

        #region Babelshark GMC
        // component Name
        public const string BabelsharkComponentKey = "Babelshark";

        // Methods
        public const string BabelsharkInitMethod = "INIT";
        /// <summary>
        /// Values in this group are fully uppercase, unlike the camelCase and PascalCase values
        /// elsewhere in the class.
        /// </summary>
        public const string BabelsharkCurrentContext = "CURRENTCONTEXT";
        public const string BabelsharkDragPosition = "DRAGPOSITION";

        // Events
        public const string BabelsharkNewItemsDisplayed = "NewItemsDisplayed";
        public const string BTGUIContextChangedKey = "BTGUIContextChanged";
        /// <summary>
        /// The value abbreviates the name to BTGUIReceivedBSObject, so it does not match the
        /// constant's name.
        /// </summary>
        public const string BTGUIReceivedBabelsharkObjectKey = "BTGUIReceivedBSObject";
        #endregion Babelshark GMC

        #region Wizard events & methods
        //Wizard events & methods
        public const string StepChanged = "StepChanged";
        public const string StepChangedParOldStepIndex = "OldStepIndex";
        public const string StepChangedParOldStepId = "OldStepId";
        public const string StepChangedParNewStepIndex = "NewStepIndex";
        public const string StepChangedParNewStepId = "NewStepId";
        #endregion Wizard events & methods

        #region VC3CoreGMC 
        public const string VC3CoreExecuteRequiredEvent = "executeRequired";

        public const string VC3CoreScan = "scan";
        public const string VC3CoreSendConfig = "sendConfig";
        public const string VC3CoreDiagnosis = "diagnosis";
        public const string VC3CoreSendConfigByButton = "sendConfigByButton";
        public const string VC3CoreDiagnosisByButton = "diagnosisByButton";
        public const string VC3CoreConnect = "connect";
        public const string VC3CoreDisconnect = "disconnect";
        public const string VC3CoreAbort = "abort";
        public const string VC3CoreTestActuator = "testActuator";

        public const string VC3CoreTestChannel = "testChannel";

        public const string VC3CoreScanSystemAutomation = "scanSystemAutomation";
        public const string VC3CoreScanSystemThermoregulation = "scanSystemThermoregulation";
        public const string VC3CoreScanSystemEnergyManagement = "scanSystemEnergyManagement";
        public const string VC3CoreScanUnknown = "scanUnknow";
        public const string VC3CoreScanEnvAndInt = "scanEnvAndInt";
        public const string VC3CoreScanPointToPoint = "scanPointToPoint";
        public const string VC3CoreScanWholePlant = "scanWholePlant";
        public const string VC3CoreScanSingleAID = "scanSingleAID";


        #endregion VC3CoreGMC

        #region VC3CUIViewer
        public const string UIStatusChangedEvent = "uiStatusChanged";
        #endregion VC3CUIViewer

        #region PlantManager
        /// <summary>
        /// These two are the only non-null values that GetPMKeyByContext returns.
        /// </summary>
        public const string DBProjectManagerKey = "DBProjectManager";
        public const string XTZProjectManagerKey = "XTZProjectManager";
        #endregion PlantManager
        /// <summary>
        /// Maps an application context to a project-manager key: OfflineCLL gives XTZProjectManager
        /// and OnlineCLL gives DBProjectManager. Every other context gives null, so callers must
        /// check for null before using the result as a key.
        /// </summary>
        public static string GetPMKeyByContext(CalraVia.Core.ApplicationContext ctx)
        {
            switch (ctx)
            {
                case CalraVia.Core.ApplicationContext.OfflineCLL:
                    return CalraVia.GUIMasterComponent.GMCCommonConstants.XTZProjectManagerKey;

                case CalraVia.Core.ApplicationContext.OnlineCLL:
                    return CalraVia.GUIMasterComponent.GMCCommonConstants.DBProjectManagerKey;

                // Any other ApplicationContext value lands here and yields null rather than an
                // exception.
                default:
                    return null;
            }
        }

    }
}
