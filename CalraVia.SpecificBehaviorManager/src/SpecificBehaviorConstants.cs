/*
 * Defines string constants only: the names of methods and events, each usually followed by the
 * names of its parameters, grouped by a shared prefix and a Par infix. No member holds state or
 * runs code, so nothing depends on call order. Each value is a compile-time constant, so code
 * built against it keeps its own copy of the literal until it is rebuilt.
 */
using System;

namespace CalraVia.SpecificBehaviorManager
{
    /// <summary>
    /// Exposes only public const fields, which are reached through the class name, so an instance
    /// gives access to nothing more.
    /// </summary>
    public class SpecificBehaviorConstants
    {
        /// <summary>
        /// The SetLoginParametersPar fields name the parameters that go with this method key, and
        /// most groups below follow the same pattern.
        /// </summary>
        public const string SetLoginParametersMethod = "SetLoginParameters";
        public const string SetLoginParametersParLogin = "Login";
        public const string SetLoginParametersParInitLibrary = "InitLibrary";
        
        /// <summary>
        /// These four event keys have no parameter-name constants of their own.
        /// </summary>
        public const string ApplicationLaunched = "applicationLaunched";
        public const string DeviceSelected = "deviceSelected";
        public const string MonitoringStarted = "monitoringStarted";
        public const string MonitoringStopped = "monitoringStopped";

        /// <summary>
        /// Old and new values appear twice, once as ids and once as indexes, which gives four
        /// separate parameter names.
        /// </summary>
        public const string StepChanged = "stepChanged";
        public const string StepChangedParOldId = "oldId";
        public const string StepChangedParNewId = "newId";
        public const string StepChangedParOldIndex = "oldIndex";
        public const string StepChangedParNewIndex = "newIndex";

        public const string ComponentStartedOrStoppedEvent = "componentStartedOrStopped";
        public const string ComponentStartedOrStoppedEventParIDEvent = "componentStartedOrStoppedIdEvent";

        /// <summary>
        /// Casing differs between groups (this one is PascalCase, the step keys are camelCase), so
        /// each value must be matched exactly wherever it is compared with the default
        /// case-sensitive string comparison.
        /// </summary>
        public const string UpdateFirmwareWorkingModeMethod = "UpdateFirmwareWorkingMode";
        public const string UpdateFirmwareWorkingModeParLogger = "Logger";
        public const string UpdateFirmwareWorkingModeParMyDocumentsFolder = "MyDocumentsFolder";
        public const string UpdateFirmwareWorkingModeParAppDataFolder = "AppDataFolder";
        public const string UpdateFirmwareWorkingModeParConfFilePath = "ConfFilePath";
        public const string UpdateFirmwareWorkingModeParLanguage = "Language";
        public const string UpdateFirmwareWorkingModeParBrand = "Brand";
        public const string UpdateFirmwareWorkingModeParComPortNumber = "ComPortNumber";
        
        public const string ErrorDataCycle = "ErrorDataCycle";
        
        public const string ErrorInCurve = "ErrorInCurve";
        /// <summary>
        /// This has the same value as ExceptionRaisedParException, so both constants refer to one
        /// key string.
        /// </summary>
        public const string ErrorInCurveParException = "Exception";

        public const string ExceptionRaised = "ExceptionRaised";
        public const string ExceptionRaisedParException = "Exception";

        public const string GetDataForControl = "GetDataForControl";
        public const string GetDataForControlParRenderingMode = "RenderingMode";

        public const string PcsChangeDeviceCalling = "PcsChangeDeviceCalling";

        public const string WorkingSessionClosed = "WorkingSessionClosed";

        public const string DownloadKey = "Download";
        public const string UploadKey = "Upload";

        public const string EnableMenuItemsKey = "enableMenuItems";
        /// <summary>
        /// This shares the value menuItemKeys with ShowMenuItemsParKeys, so the two would collide
        /// in one dictionary.
        /// </summary>
        public const string EnableMenuItemsParKeys = "menuItemKeys";
        public const string EnableMenuItemsParEnabled = "enabled";

        public const string ShowMenuItemsKey = "showMenuItems";
        public const string ShowMenuItemsParKeys = "menuItemKeys";
        public const string ShowMenuItemsParShow = "show";

        public const string CloseSessionKey = "closeSession";
        public const string ShowMessageKey = "ShowMessage";
        public const string ShowMessageKeyParMessage = "Message";
        public const string ShowMessageKeyParLocalize = "Localize";
        public const string ShowMessageKeyParIcon = "Icon";
        public const string ShowMessageKeyParButtons = "Buttons";
        public const string CloseApplicationKey = "CloseApplication";
        public const string LockGuiKey = "LockGui";
        public const string ResetStyleKey = "ResetStyle";
        /// <summary>
        /// This belongs with LockGuiKey even though ResetStyleKey sits between them; order here has
        /// no effect.
        /// </summary>
        public const string LockGuiParIsCursorHourGlass = "IsCursorHourGlass";
        public const string UnlockGuiKey = "UnlockGui";
        public const string SetSelectedTabOnMenu = "SetSelectedTabOnMenu";
        /// <summary>
        /// Unlike most parameter names, this value repeats the full constant name.
        /// </summary>
        public const string SetSelectedTabOnMenuParTabName = "SetSelectedTabOnMenuParTabName";
        public const string StopUpdatedOnSdc = "StopUpdatedOnSdc";
        /// <summary>
        /// The constant names begin with Modbus, but the values are lowercase and leave that word
        /// out; at run time only the value counts.
        /// </summary>
        public const string ModbusConvertParamTreeToGMData = "convertParameterTreeToGMData";
        public const string ModbusConvertParamTreeToGMDataParReadablePars = "readablePars";
        public const string ModbusConvertParamTreeToGMDataParWriteablePars = "writeablePars";
        public const string ModbusConvertParamTreeToGMDataParCurvesPresence = "curvesPresence";
        public const string ModbusConvertParamTreeToGMDataParLanguage = "language";
        public const string ModbusConvertParamForceDisabledUpdFRW = "disabledfrw";
        public const string SetReloadLoginParametersMethod = "SetReloadLoginParameters";
        public const string ID_HWManagedParam = "id_hwmanagedparam"; 
        public const string SetInitLibraryKey = "setInitLibrary";
        public const string SetOnlyUpdFrw = "setonlyupdfrw";
        public const string SetInitLibraryParInitLibrary = "initLibrary";
        public const string StopMonitoring = "stopMonitoring";
        public const string StartMonitoring = "startMonitoring";
        public const string StopPolling = "StopPolling";
        /// <summary>
        /// Writable and Writeable are both used in these names; only the exact string value matters
        /// when keys are compared.
        /// </summary>
        public const string RetrieveWritableParametersKey = "RetrieveWritableParameters";
        public const string WriteWriteableParameters = "WriteWriteableParameters";
        public const string WriteWriteableParametersParHt = "Ht";
        public const string GetWriteableParameters = "GetWriteableParameters";
        /// <summary>
        /// This key has two parameter names, while StopProgressBarWaitKey has none.
        /// </summary>
        public const string StartProgressBarWaitKey = "StartProgressBarWait";
        public const string StartProgressBarWaitParMode = "WaitMode";
        public const string StartProgressBarWaitParMaxProgressValue = "MaxProgressValue";
        public const string StopProgressBarWaitKey = "StopProgressBarWait";
    }
}
