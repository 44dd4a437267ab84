/*
 * Coordinates a Modbus device session for a host application. The host calls IncomingCallHandler
 * with a string key and a parameter dictionary. Each key either updates the page, monitoring and
 * error flags held here, or passes work back to the host through RaiseSpecificBehaviorEvent with
 * its own event keys. SetupMenus recomputes menu enablement from those flags after most state
 * changes, while menu and step visibility come from the GraphicFileManager built when login
 * parameters arrive. Download and Upload disable every menu and lock the GUI while they run, then
 * restore both in finally blocks. Firmware update closes the session before running the update
 * library.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.IO;

using CalraVia.SpecificBehaviorManager;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Exceptions;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Logging;
using CalraVia.Converters.ModBus;
using CalraVia.ModbusBehavior.Model;
using CalraVia.ModbusBehavior.Graphic;
using CalraVia.Core.Utils;

namespace CalraVia.ModbusBehavior
{
    /// <summary>
    /// Holds the state of the selected device session between host calls; the fields below are
    /// reset only by the specific keys that handle them.
    /// </summary>
    public class ModbusBehavior : SpecificBehavior
    {
        #region Private field
        /// <summary>
        /// Page reported by the last component-started event; it starts at Nothing and is set back
        /// to Nothing by applicationLaunched and setonlyupdfrw.
        /// </summary>
        private PcsCurrentPage _currentActivePage;
        /// <summary>
        /// True while the user wants monitoring on; IsMonitoringActive also requires that this
        /// class has not paused it on a page switch.
        /// </summary>
        private bool           _isMonitoringActivatedByTheUser;
        /// <summary>
        /// Set when this class paused monitoring because the configuration or curve page opened, so
        /// a later monitor page can restart it.
        /// </summary>
        private bool           _isMonitoringStoppedForced;
        /// <summary>
        /// Menu model built once in the constructor; ForceDisabledUpdFRW and item visibility are
        /// changed on this same instance.
        /// </summary>
        private readonly MenuItems _menuItems;
        private GraphicFileManager _graphicFileManager;
        private bool               _isDataCycleErrorOccurred;
        /// <summary>
        /// While set, GetDataForControl requests nothing from the host and returns null; only
        /// deviceSelected clears it.
        /// </summary>
        private bool               _isErrorInCurve;
        private bool               _isWorkingSessionClosed;
        /// <summary>
        /// Limits the GetWriteableParameters request to the first configuration page visit per
        /// selected device.
        /// </summary>
        private bool               _isWriteableParametersAlreadyShown;
        private bool               _isFwUpdateDone;
        /// <summary>
        /// Suppresses further error dialogs after the first one until deviceSelected clears it.
        /// </summary>
        private bool               _isErrorMessageShown;
        private bool _isGenericError;
        /// <summary>
        /// Nullable values last received from SetLoginParameters or SetReloadLoginParameters; a
        /// null login skips building the graphic manager.
        /// </summary>
        private int? _login = null;
        private int? _initLibrary = null;
        #endregion Private field

        #region Constructor

        /// <summary>
        /// Builds the menu model only; nothing is sent to the host until Init or a later call runs
        /// SetupMenus.
        /// </summary>
        public ModbusBehavior()
        {
            _menuItems = MenuItems.CreateMenuItems();
            _currentActivePage = PcsCurrentPage.Nothing;
            _isMonitoringActivatedByTheUser = false;
            _isMonitoringStoppedForced = false;
            _isDataCycleErrorOccurred = false;
            _isErrorInCurve = false;
            _isWorkingSessionClosed = false;
            _isWriteableParametersAlreadyShown = false;
            _isGenericError = false;
            _isFwUpdateDone = false;
            _isErrorMessageShown = false;
        }

        #endregion Constructor

        /// <summary>
        /// Sends the initial enabled or disabled state of every menu to the host.
        /// </summary>
        public override void Init()
        {
            SetupMenus();
        }

        /// <summary>
        /// Dispatches a host call by key. Returns InputError for an empty or unknown key and
        /// MissingParameter only when UpdateFirmwareWorkingMode lacks a required key. Otherwise
        /// returns OK. Any exception, including a missing dictionary key or a failed cast, is
        /// caught and returned as Exception.
        /// </summary>
        public override SpecificCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            try
            {
                // Cleared first so keys that produce no data, and the GetDataForControl early
                // exit, hand back null.
                returnValue = null;
                if(string.IsNullOrEmpty(methodKey))
                    return SpecificCallResult.InputError;

                switch(methodKey)
                {
                    case "Upload":
                        Upload();
                        returnValue = true;
                        break;
                    case "Download":
                        Download();
                        returnValue = true;
                        break;
                    // A device change only stops polling; the session flags are reset later by
                    // deviceSelected.
                    case "PcsChangeDeviceCalling":
                        RaiseStopPollingEvent();
                        break;
                    case "GetDataForControl":
                        // After a curve error no data is requested, and returnValue stays null
                        // until deviceSelected clears the error.
                        if(_isErrorInCurve)
                            break;
                        returnValue = RaiseGetDataForControlEvent(parameters["RenderingMode"]);
                        break;
                    // Starts a fresh session for the newly chosen device. It clears the
                    // completion, closed, error and message flags so menus leave the error-style
                    // state, and the next configuration visit requests writeable parameters again.
                    case "deviceSelected":
                        _isWorkingSessionClosed = false;
                        _isWriteableParametersAlreadyShown = false;
                        _isFwUpdateDone = false;
                        _isErrorMessageShown = false;
                        ResetErrors();
                        SetupMenus();
                        break;
                    case "SetLoginParameters":
                        // Direct casts: a missing key or a non-int value throws and is returned as
                        // Exception, while a null entry gives null and skips the setup below.
                        _login = (int?)parameters["Login"];
                        _initLibrary = (int?)parameters["InitLibrary"];
                        if (string.IsNullOrEmpty(ConfFileFullPath) || _login == null)
                            break;
                        // The manager is built from login and config path; visibility is applied
                        // to menus and steps before any init library value is sent to the host.
                        _graphicFileManager = GraphicFileManager.GetInstance((int)_login, ConfFileFullPath);
                        UpdateGraphicStatus();
                        if (_graphicFileManager.InitLibrary == null)
                            break;
                        RaiseSetInitLibrary((int)_graphicFileManager.InitLibrary);
                        break;
                    case "SetReloadLoginParameters":
                        _login = (int?)parameters["Login"];
                        _initLibrary = (int?)parameters["InitLibrary"];
                        if (string.IsNullOrEmpty(ConfFileFullPath) || _login == null)
                            break;
                        // Differs from SetLoginParameters only in releasing the current
                        // GraphicFileManager instance before requesting one again.
                        GraphicFileManager.ReleaseInstance();
                        _graphicFileManager = GraphicFileManager.GetInstance((int)_login, ConfFileFullPath);
                        UpdateGraphicStatus();
                        if (_graphicFileManager.InitLibrary == null)
                            break;
                        RaiseSetInitLibrary((int)_graphicFileManager.InitLibrary);
                        break;
                    case "convertParameterTreeToGMData":
                        // These 'as' casts give null for a value of the wrong type instead of
                        // throwing; the converter receives whatever results.
                        var readablePars = parameters["readablePars"] as ParametersTree;
                        var writeablePars = parameters["writeablePars"] as ParametersTree;
                        var curvesPresence = parameters["curvesPresence"] as CurvesPresence;
                        var parLanguage = parameters["language"] as string;
						// Optional override applied before conversion: a null or non-int value
						// leaves the menu setting unchanged, but a missing key still throws and is
						// returned as Exception.
						int? disabledfrw = parameters["disabledfrw"] as int?;
						if (disabledfrw != null)
							_menuItems.ForceDisabledUpdFRW = (int)disabledfrw;
                        GUIMasterData gmData = Converter.ParametersTreeToGMData(readablePars, writeablePars, curvesPresence, parLanguage);
                        // Steps registered as not visible by UpdateGraphicStatus are hidden in the
                        // converted data before it is returned.
                        HideNotVisibleSteps(gmData);
                        returnValue = gmData;
                        break;
                    case "UpdateFirmwareWorkingMode":
                        const string logger = "Logger";
                        const string myDocumentsFolder = "MyDocumentsFolder";
                        const string appDataFolder = "AppDataFolder";
                        const string brand = "Brand";
                        const string language = "Language";
                        const string confFilePath = "ConfFilePath";
                        const string id_hwmanagedparam = "id_hwmanagedparam";
                        const string comPortNumber = "ComPortNumber";
                        // ComPortNumber is the only optional key; if any other listed key is
                        // absent the call returns MissingParameter without changing state.
                        if (!parameters.ContainsKey(logger) || !parameters.ContainsKey(myDocumentsFolder) || !parameters.ContainsKey(appDataFolder) || !parameters.ContainsKey(brand) || !parameters.ContainsKey(language) || !parameters.ContainsKey(confFilePath) || !parameters.ContainsKey(id_hwmanagedparam))
                            return SpecificCallResult.MissingParameter;
                        var log = parameters[logger] as Logger;
                        var lang = parameters[language] as string;
                        var b = parameters[brand] as string;
                        var mydocuments = parameters[myDocumentsFolder] as string;
                        var appData = parameters[appDataFolder] as string;
                        var id_hws = parameters[id_hwmanagedparam] as List<int>;
                        int? comPort = null;
                        if (parameters.ContainsKey(comPortNumber))
                            comPort = (int)parameters[comPortNumber];
                        var confPath = parameters[confFilePath] as string;
                        // The update's bool result goes back to the host, but the session is
                        // marked done either way. SetupMenus then feeds this flag through the same
                        // argument as the error flags.
                        returnValue = UpdateFirmware(log, mydocuments, appData, confPath, lang, b, comPort, id_hws);
                        _isFwUpdateDone = true;
                        SetupMenus();
                        break;
                    case "applicationLaunched":
                        // A fresh launch returns to no page and selects the tools tab.
                        _currentActivePage = PcsCurrentPage.Nothing;
                        SetupMenus();
                        RaiseSetSelectedTabOnMenu("tools");
                        break;
                    case "monitoringStarted":
                        // Records the user's request and refreshes menus before starting the
                        // progress bar; monitoringStopped mirrors this.
                        _isMonitoringActivatedByTheUser = true;
                        SetupMenus();
                        RaiseStartProgressBarWaitEvent();
                        break;
                    case "monitoringStopped":
                        _isMonitoringActivatedByTheUser = false;
                        SetupMenus();
                        RaiseStopProgressBarWaitEvent();
                        break;
                    case "componentStartedOrStopped":
                        // Direct cast: a missing or non-string id is returned as Exception, and
                        // ids the handler does not know are ignored.
                        ManageComponentStartedOrStopped((string)parameters["componentStartedOrStoppedIdEvent"]);
                        break;
                    case "setonlyupdfrw":
                        // Same optional override as in convertParameterTreeToGMData, followed by a
                        // return to no page and a menu refresh.
                        var disabledfrwParam = parameters["disabledfrw"] as int?;
                        if (disabledfrwParam != null)
                            _menuItems.ForceDisabledUpdFRW = (int)disabledfrwParam;
                        _currentActivePage = PcsCurrentPage.Nothing;
                        SetupMenus();
                        break;
                    case "ErrorInCurve":
                        {
                            // Both exception keys share one handler; the flag only decides which
                            // error flag code 1 sets. A missing or non-BTException value reaches
                            // the handler as null, and reading its ErrorCode throws, which is
                            // returned as Exception.
                            ManageBTExceptionFromCaller(parameters["Exception"] as BTException, true);
                        }
                        break;
                    case "ExceptionRaised":
                        {
                            ManageBTExceptionFromCaller(parameters["Exception"] as BTException, false);
                        }
                        break;
                    case "ErrorDataCycle":
                        // Clears both monitoring flags so no page switch restarts monitoring. It
                        // then stops updates and the progress bar before the menus switch to the
                        // error state.
                        _isMonitoringActivatedByTheUser = false;
                        _isMonitoringStoppedForced = false;
                        _isDataCycleErrorOccurred = true;
                        RaiseStopUpdatedOnSdc();
                        RaiseStopProgressBarWaitEvent();
                        SetupMenus();
                        break;
                    case "WorkingSessionClosed":
                        // A closed working session puts menus in the same state as an error until
                        // deviceSelected.
                        _isWorkingSessionClosed = true;
                        SetupMenus();
                        break;
                    default:
                        // Unknown keys change no state.
                        return SpecificCallResult.InputError;
                }
                return SpecificCallResult.OK;
            }
            catch (Exception e)
            {
                // The caught exception itself is handed back in returnValue.
                returnValue = e;
                return SpecificCallResult.Exception;
            }
        }

        /// <summary>
        /// Asks for confirmation first. Only a true answer reads writable parameters from the host,
        /// sends them back for writing and shows a success message. In every case the finally block
        /// unlocks the GUI, recomputes menus and stops the progress bar, even when the bar was
        /// never started.
        /// </summary>
        private void Download()
        {
            try
            {
                // Menus are disabled and the GUI locked before the dialog, so no menu action can
                // be triggered while the dialog or transfer runs.
                DisableAllMenus();
                LockGui();
                if (RaiseAskQuestion("messages.download.areYouSure", true,(int) MessageIcon.Information, (int)MessageButtons.YesNoCancel))
                {
                    RaiseStartProgressBarWaitEvent();
                    // The table comes back through the event's return value. A non-null value of
                    // another type makes the cast throw, which skips the write and the success
                    // message.
                    var writablePars = CallRetrieveWritableParametersMethodOnSdc();
                    WriteWriteableParameters(writablePars);
                    RaiseShowMessage("messages.downloadSuccessful", true, (int)MessageIcon.Information, (int)MessageButtons.Ok);
                }
            }
            finally
            {
                UnlockGui();
                SetupMenus();
                RaiseStopProgressBarWaitEvent();
            }
        }

        /// <summary>
        /// Requests the writeable parameters from the host, then resets styles. Menu, lock and
        /// progress-bar handling is the same as in Download, without a confirmation dialog.
        /// </summary>
        private void Upload()
        {
            try
            {
                DisableAllMenus();
                LockGui();
                RaiseStartProgressBarWaitEvent();
                GetWriteableParams();
                ResetStyles();
            }
            finally
            {
                UnlockGui();
                SetupMenus();
                RaiseStopProgressBarWaitEvent();
            }
        }

        /// <summary>
        /// Sends the ResetStyle event with no parameters and ignores the reply.
        /// </summary>
        private void ResetStyles()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("ResetStyle", null, out returnValue);
        }

        /// <summary>
        /// Closes the current session, then configures and runs an AFDIM.UPDFRW instance from the
        /// device description. Returns false if Init reports FALSE or anything throws, logging
        /// through the logger if one was given. Returns true once RunAction returns.
        /// </summary>
        private bool UpdateFirmware(Logger logger, string myDocumentsFolder, string appDataFolder, string confFileName, string langCode, string brand, int? comPortNumber, List<int> ID_HWs)
        {
            try
            {
                CloseSession();
                AFDIM.UPDFRW afdim = new AFDIM.UPDFRW();
                string reply = string.Empty;
                // Example: appDataFolder "Data" and confFileName "Dev1" give
                // Data\Dev1\DeviceDescription.xml on Windows.
                var devDescriptioFullName = Path.Combine(appDataFolder, confFileName);
                devDescriptioFullName = Path.Combine(devDescriptioFullName, "DeviceDescription.xml");
                afdim.Init(devDescriptioFullName, ref reply);

                // Init reports failure through the reply string; ToUpper makes the check ignore
                // case, so "false" also stops here.
                if (reply.ToUpper().Equals("FALSE"))
                {
                    if (logger != null)
                        logger.Log("[ModbusBehavior][UpdateFirmware] Error in Afdim Init method");
                    return false;
                }
                // Library logging is turned on only when a logger is given and its level is above
                // zero.
                afdim.Logging = logger != null && logger.GetLevel() > 0;
                afdim.UICulture = langCode;
                afdim.BaudRate = AFDIM.UPDFRW.enBaudRate.BT38400;
                afdim.ProtocolMode = AFDIM.UPDFRW.enProtocolMode.ModBus;
                afdim.ID_HWs = ID_HWs;

                // Brand is assigned only when one of the three helpers matches; otherwise the code
                // leaves it unassigned.
                if (BrandHelper.IsBrandCalraVia(brand))
                {
                    afdim.Brand = AFDIM.UPDFRW.enBrand.CALRAVIA;
                }
                else if (BrandHelper.IsBrandCalberix(brand))
                {
                    afdim.Brand = AFDIM.UPDFRW.enBrand.CALBERIX;
                }
                else if (BrandHelper.IsBrandVeldenia(brand))
                {
                    afdim.Brand = AFDIM.UPDFRW.enBrand.VELDENIA;
                }
                afdim.PathCommonApplicationData = appDataFolder;
                afdim.PathMyDocument = myDocumentsFolder;
                // Without a port number, CommPort is left unassigned.
                if (comPortNumber != null)
                    afdim.CommPort = (int)comPortNumber;

                afdim.RunAction();
                return true;
            }
            catch (Exception ex)
            {
                if (logger != null)
                    logger.LogException("[ModbusBehavior][UpdateFirmware]", ex);
                return false;
            }
        }

        /// <summary>
        /// Forwards a GUI lock to the host; callers undo it with UnlockGui in a finally block.
        /// </summary>
        private void LockGui()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("LockGui", null, out returnValue);
        }

        private void UnlockGui()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("UnlockGui", null, out returnValue);
        }

        /// <summary>
        /// Sends the parameter table to the host under the key "Ht".
        /// </summary>
        private void WriteWriteableParameters(Hashtable ht)
        {
            object returnValue;
            var dictionary = new Dictionary<string,object>();
            dictionary.Add("Ht", ht);
            RaiseSpecificBehaviorEvent("WriteWriteableParameters", dictionary, out returnValue);
        }

        private void GetWriteableParams()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("GetWriteableParameters", null, out returnValue);
        }

        /// <summary>
        /// Returns null if the host leaves the return value empty.
        /// </summary>
        private Hashtable CallRetrieveWritableParametersMethodOnSdc()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("RetrieveWritableParameters", null, out returnValue);
            return (Hashtable)returnValue;
        }

        /// <summary>
        /// Acts on the exception's ErrorCode. Code 1 records an error, clears both monitoring
        /// flags, stops monitoring and polling, and later refreshes menus. Code 2 only shows the
        /// message, code 4 shows it and closes the application, and any other code does nothing.
        /// Example: code 1 from ErrorInCurve sets _isErrorInCurve, so later GetDataForControl calls
        /// return no data.
        /// </summary>
        private void ManageBTExceptionFromCaller(BTException exception, bool isErrorInCurve)
        {
            bool showMessage = false;
            bool closeApplication = false;
            bool setupMenus = false;
            switch (exception.ErrorCode)
            {
                case 1:
                    showMessage = true;
                    setupMenus = true;
                    if (isErrorInCurve)
                        _isErrorInCurve = true;
                    else
                        _isGenericError = true;
                    _isMonitoringActivatedByTheUser = false;
                    _isMonitoringStoppedForced = false;
                    RaiseStopMonitoringEvent();
                    RaiseStopPollingEvent();
                    break;
                case 2:
                    showMessage = true;
                    break;
                case 4:
                    showMessage = true;
                    closeApplication = true;
                    break;
            }

            if(showMessage)
            {
                // Only the first message since the last deviceSelected is shown; later errors
                // still take their other actions.
                if (!_isErrorMessageShown)
                    RaiseShowMessage(exception.Message, false,
                                 (int)MessageIcon.Error, (int)MessageButtons.Ok);
                _isErrorMessageShown = true;
            }

            // The close event is raised after the message event.
            if (closeApplication)
                RaiseCloseApplication();

            // Menus are recomputed last, after the error flag is set, so they reflect the error
            // state.
            if (setupMenus)
                SetupMenus();
        }

        /// <summary>
        /// Asks the host to close the session; UpdateFirmware calls this before loading the device
        /// description.
        /// </summary>
        private void CloseSession()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("closeSession", null, out returnValue);
        }

        /// <summary>
        /// Applies only when the main configuration is an SDCMainConfiguration; any other type is
        /// left unchanged.
        /// </summary>
        private void HideNotVisibleSteps(GUIMasterData gmData)
        {
            var config = gmData.GetMainConfiguration();
            if (config is SDCMainConfiguration)
            {
                foreach (int val in StepVisibilityManager.GetInstance().GetNotVisibleSteps())
                    (config as SDCMainConfiguration).SetStepVisibilityByStepId(val, false);
            }
        }

        /// <summary>
        /// Splits all menus into enabled and disabled sets for the current page and monitoring
        /// state. A finished firmware update, any recorded error or a closed working session count
        /// as one data-error condition. Both sets are sent, so every menu key gets an explicit
        /// state.
        /// </summary>
        private void SetupMenus()
        {
            MenuItems enabledMenuItems;
            MenuItems disabledMenuItems;
            _menuItems.GetEnabledAndDisabledMenus(_currentActivePage, IsMonitoringActive(), _isFwUpdateDone || ErrorExists() || _isWorkingSessionClosed, out enabledMenuItems, out disabledMenuItems);

            RaiseEnableMenuItemsEvent(enabledMenuItems.GetKeys(), true);
            RaiseEnableMenuItemsEvent(disabledMenuItems.GetKeys(), false);
        }

        /// <summary>
        /// Disables every key in the menu model regardless of page or flags; SetupMenus restores
        /// the computed state afterwards.
        /// </summary>
        private void DisableAllMenus()
        {
            RaiseEnableMenuItemsEvent(_menuItems.GetKeys(), false);
        }

        /// <summary>
        /// Tracks the page the host shows. Re-entering the current page returns at once, without a
        /// menu refresh. A monitor page resumes monitoring this class paused, while the
        /// configuration or curve page pauses active monitoring and marks it forced. Unknown ids
        /// return without touching menus.
        /// </summary>
        private void ManageComponentStartedOrStopped(string idEvent)
        {
            switch (idEvent)
            {
                case "valuesMonitorStarted":
                    if (_currentActivePage == PcsCurrentPage.ValuesMonitor)
                        return;
                    _currentActivePage = PcsCurrentPage.ValuesMonitor;
                    // Resumes only when the user still wants monitoring and it was paused by a
                    // page switch, not when the user stopped it.
                    if (_isMonitoringActivatedByTheUser && _isMonitoringStoppedForced)
                    {
                        RaiseStartProgressBarWaitEvent();
                        RaiseStartMonitoringEvent();
                        _isMonitoringStoppedForced = false;
                    }
                    break;
                case "btRdStarted":
                    if (_currentActivePage == PcsCurrentPage.Monitoring)
                        return;
                    _currentActivePage = PcsCurrentPage.Monitoring;
                    if (_isMonitoringActivatedByTheUser && _isMonitoringStoppedForced)
                    {
                        RaiseStartProgressBarWaitEvent();
                        RaiseStartMonitoringEvent();
                        _isMonitoringStoppedForced = false;
                    }
                    break;
                case "btWpStarted":
                    if (_currentActivePage == PcsCurrentPage.Configuration)
                        return;
                    _currentActivePage = PcsCurrentPage.Configuration;
                    // Pauses active monitoring and marks the pause as forced so a later monitor
                    // page resumes it.
                    if (IsMonitoringActive())
                    {
                        RaiseStopProgressBarWaitEvent();
                        RaiseStopMonitoringEvent();
                        _isMonitoringStoppedForced = true;
                    }
                    // Writeable parameters are requested only on the first configuration visit per
                    // device; later visits do not request them again.
                    if (_isWriteableParametersAlreadyShown)
                        break;
                    _isWriteableParametersAlreadyShown = true;
                    GetWriteableParams();
                    break;
                case "curveStarted":
                    if (_currentActivePage == PcsCurrentPage.Curve)
                        return;
                    _currentActivePage = PcsCurrentPage.Curve;
                    // Same pause as for the configuration page; the stop events are raised in the
                    // opposite order.
                    if (IsMonitoringActive())
                    {
                        RaiseStopMonitoringEvent();
                        RaiseStopProgressBarWaitEvent();
                        _isMonitoringStoppedForced = true;
                    }
                    break;
                default:
                    return; 
            }

            SetupMenus();
        }

        private void RaiseStopPollingEvent()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("StopPolling", null, out returnValue);
        }

        private void RaiseStartMonitoringEvent()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("startMonitoring", null, out returnValue);
        }

        private void RaiseStopMonitoringEvent()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("stopMonitoring", null, out returnValue);
        }

        /// <summary>
        /// Every start request sends WaitMode 0.
        /// </summary>
        private void RaiseStartProgressBarWaitEvent()
        {
            object returnValue;
            var dictionary = new Dictionary<string, object>();
            dictionary.Add("WaitMode", 0);
            RaiseSpecificBehaviorEvent("StartProgressBarWait", dictionary, out returnValue);
        }

        private void RaiseStopProgressBarWaitEvent()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("StopProgressBarWait", null, out returnValue);
        }

        private void RaiseStopUpdatedOnSdc()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("StopUpdatedOnSdc", null, out returnValue);
        }

        /// <summary>
        /// Sends the keys together with one enabled value, so a single call sets all of them to the
        /// same state.
        /// </summary>
        private void RaiseEnableMenuItemsEvent(List<string> keys, bool enabled)
        {
            object returnValue;
            var dictionary = new Dictionary<string, object>()
                                  {
                                      {"menuItemKeys", keys},
                                      {"enabled", enabled}
                                  };
            RaiseSpecificBehaviorEvent("enableMenuItems", dictionary, out returnValue);
        }

        private void RaiseSetSelectedTabOnMenu(string tabName)
        {
            object returnValue;
            var dictionary = new Dictionary<string, object>()
                                  {
                                      {"SetSelectedTabOnMenuParTabName", tabName},
                                  };
            RaiseSpecificBehaviorEvent("SetSelectedTabOnMenu", dictionary, out returnValue);
        }

        private void RaiseSetInitLibrary(int initLibrary)
        {
            object returnValue;
            var dictionary = new Dictionary<string, object>()
                                  {
                                      { "initLibrary", initLibrary }
                                  };
            RaiseSpecificBehaviorEvent("setInitLibrary", dictionary, out returnValue);
        }

        /// <summary>
        /// Passes the rendering mode through unchanged and returns whatever the host puts in the
        /// return value.
        /// </summary>
        private object RaiseGetDataForControlEvent(object renderingMode)
        {
            object returnValue;
            var dictionary = new Dictionary<string, object>
            {
                {"RenderingMode", renderingMode}
            };
            RaiseSpecificBehaviorEvent("GetDataForControl", dictionary, out returnValue);
            return returnValue;
        }

        /// <summary>
        /// Questions and plain messages both use the ShowMessage event. The result is true only
        /// when the host returns a boxed true, so null or any non-bool counts as false.
        /// </summary>
        private bool RaiseAskQuestion(string message, bool localize, int icon, int buttons)
        {
            object returnValue;
            var dictionary = new Dictionary<string, object>
            {
                {"Message", message},
                {"Localize", localize},
                {"Icon", icon},
                {"Buttons", buttons}
            };
            RaiseSpecificBehaviorEvent("ShowMessage", dictionary, out returnValue);
            return (returnValue is bool) && (bool) returnValue;
        }

        /// <summary>
        /// Reuses RaiseAskQuestion and discards its answer.
        /// </summary>
        private void RaiseShowMessage(string message, bool localize, int icon, int buttons)
        {
            RaiseAskQuestion(message, localize, icon, buttons);
        }

        private void RaiseCloseApplication()
        {
            object returnValue;
            RaiseSpecificBehaviorEvent("CloseApplication", null, out returnValue);
        }

        private void RaiseShowMenuItemsEvent(List<string> keys, bool show)
        {
            object returnValue;
            var dictionary = new Dictionary<string, object>
                {
                    {"menuItemKeys", keys},
                    {"show", show}
                };
            RaiseSpecificBehaviorEvent("showMenuItems", dictionary, out returnValue);
        }

        /// <summary>
        /// Example: the user started monitoring, then opened the configuration page, which set the
        /// forced flag. That gives false, so menus use their not-active flags.
        /// </summary>
        private bool IsMonitoringActive()
        {
            return _isMonitoringActivatedByTheUser && !_isMonitoringStoppedForced;
        }

        /// <summary>
        /// Applies visibility from the graphic manager. Each non-null flag shows or hides its menu
        /// item if the item exists, and a null flag leaves the item unchanged. It returns early if
        /// no manager was built yet.
        /// </summary>
        private void UpdateGraphicStatus()
        {
            if (_graphicFileManager == null)
                return;

            if (_graphicFileManager.IsUpgradeFirmwareVisible != null)
            {
                var item = _menuItems.GetMenuItem("fwUpdate");
                if (item != null)
                {
                    if ((bool)_graphicFileManager.IsUpgradeFirmwareVisible)
                        item.Show();
                    else
                        item.Hide();
                }
            }

            if (_graphicFileManager.IsPrintToFileVisible != null)
            {
                var item = _menuItems.GetMenuItem("printToFile");
                if (item != null)
                {
                    if ((bool)_graphicFileManager.IsPrintToFileVisible)
                        item.Show();
                    else
                        item.Hide();
                }
            }

            if (_graphicFileManager.IsTestVisible != null)
            {
                var item = _menuItems.GetMenuItem("testExecution");
                if (item != null)
                {
                    if ((bool)_graphicFileManager.IsTestVisible)
                        item.Show();
                    else
                        item.Hide();
                }
            }

            if (_graphicFileManager.IsLogVisible != null)
            {
                var item = _menuItems.GetMenuItem("log");
                if (item != null)
                {
                    if ((bool)_graphicFileManager.IsLogVisible)
                        item.Show();
                    else
                        item.Hide();
                }
            }

            if (_graphicFileManager.IsFilterVisible != null)
            {
                var item = _menuItems.GetMenuItem("nodesVisibility");
                if (item != null)
                {
                    if ((bool)_graphicFileManager.IsFilterVisible)
                        item.Show();
                    else
                        item.Hide();
                }
            }

            // Tab ids and their visibility are recorded on every call, regardless of the menu
            // checks above; HideNotVisibleSteps reads them later.
            StepVisibilityManager.GetInstance().AddStepVisibility(_graphicFileManager.MainTabID, _graphicFileManager.IsMainVisible);
            StepVisibilityManager.GetInstance().AddStepVisibility(_graphicFileManager.FilterTabID, _graphicFileManager.IsFilterVisible);
            StepVisibilityManager.GetInstance().AddStepVisibility(_graphicFileManager.CurveIDNTabID, _graphicFileManager.IsCurveIDNVisible);
            StepVisibilityManager.GetInstance().AddStepVisibility(_graphicFileManager.CurveIGTabID, _graphicFileManager.IsCurveIGVisible);
            StepVisibilityManager.GetInstance().AddStepVisibility(_graphicFileManager.CurveITTabID, _graphicFileManager.IsCurveITVisible);
            StepVisibilityManager.GetInstance().AddStepVisibility(_graphicFileManager.ConfigTabID, _graphicFileManager.IsConfigVisible);
            StepVisibilityManager.GetInstance().AddStepVisibility(_graphicFileManager.FirstPageTabId, _graphicFileManager.IsFirstPageVisible);

            MenuItems visibleMenuItems;
            MenuItems hiddenMenuItems;
            // Visibility is sent for all menu items, including those not touched above.
            _menuItems.GetVisibleAndHiddenMenus(out visibleMenuItems, out hiddenMenuItems);
            RaiseShowMenuItemsEvent(visibleMenuItems.GetKeys(), true);
            RaiseShowMenuItemsEvent(hiddenMenuItems.GetKeys(), false);
        }

        /// <summary>
        /// Clears only the three error flags; deviceSelected resets the message and session flags
        /// separately.
        /// </summary>
        private void ResetErrors()
        {
            _isDataCycleErrorOccurred = false;
            _isErrorInCurve = false;
            _isGenericError = false;
        }

        /// <summary>
        /// True when any of the three error flags is set; SetupMenus combines it with the
        /// firmware-done and session-closed flags.
        /// </summary>
        private bool ErrorExists()
        {
            return _isDataCycleErrorOccurred || _isErrorInCurve || _isGenericError;
        }
    }
}
