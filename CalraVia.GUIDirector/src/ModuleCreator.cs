/*
 * Builds the application's main modules once and then routes their events to the shared controller
 * reached through AppHelper.Controller. Construction does all the setup in a fixed order: it
 * connects the databases for DB-based applications, initializes the resource managers, picks the
 * plant data-flow helper for the application type, creates the GUI master and the optional SVM
 * module, and finally wires their events. Along the way it reports progress through the static
 * ReportInitProgress event at 25, 35, 40, 65, 75 and 80. Once built, the handlers forward GUI
 * commands, component events, data-flow changes and VC3 core notifications to the controller; the
 * VC3 handlers also lock and unlock menus and show a window asking for a local button press.
 * Dispose releases the modules and helpers in an order where the GUI master outlives the
 * components that are disposed through it.
 */
using calravia.GUIMaster;
using CalraVia.Converters.XmlToXml;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Data.DMController;
using CalraVia.GUI.CommonComponents.ThreadSafety;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Factories;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Model;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Reflection;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterComponent;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using BTDevice = CyneVex.BTDevice;
using CatalogueBTFile = CyneVex.CatalogueBTFile;
using CatalogueBTFirmware = CyneVex.CatalogueBTFirmware;
using CatalogueBTPackage = CyneVex.CatalogueBTPackage;
using CatalogueBTUnicodeSet = CyneVex.CatalogueBTUnicodeSet;
using CalraVia.Localizer.Manager;
using CalraVia.PlantDatabaseManager;
using CalraVia.SpecificBehaviorManager;
using CalraVia.SVM;
using CalraVia.UpdateChecker;
using CalraVia.VC3Util;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Timers;
using System.Windows;
using System.Windows.Forms;
using System.Xml;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Singleton reached through GetInstance. The constructor catches every exception, shows it and
    /// closes the application, so it never throws to the caller. After a failure the fields it did
    /// not reach stay null.
    /// </summary>
    class ModuleCreator 
    {
        #region PRIVATE MEMBERS

        /// <summary>
        /// Remains null unless the application is validation-based and both rule XML paths are
        /// configured. AssignSvmEvents, UnassignSvmEvents and DisposeSvmModule all skip work when
        /// it is null.
        /// </summary>
        private CalraVia.SVM.SVM _svmModule;
        /// <summary>
        /// Set by CreateGuiMasterModule and cleared by DisposeGuiMasterModule. Most GUI handlers
        /// and Dispose use it without a null check, so they need a successful construction.
        /// </summary>
        private GUIMasterManager _guiMasterModule;

        /// <summary>
        /// Holds the one instance created by GetInstance; ReleaseInstance clears it.
        /// </summary>
        private static ModuleCreator _instance;
        /// <summary>
        /// Lock object for GetInstance, so that two first callers cannot each run the constructor.
        /// </summary>
        private static readonly object _lockObj = new object();
        /// <summary>
        /// NoDeviceDefPlantDataFlowHelper for PowerControllKeyO and PlantDataFlowHelper for every
        /// other application type. Its events feed the controller through the
        /// _multiProjectDataFlow_ handlers.
        /// </summary>
        private IPlantDataFlowHelper _multiProjectDataFlow;
        /// <summary>
        /// Assigned only in the PowerControllKeyO branch of the constructor; for other application
        /// types it stays null.
        /// </summary>
        private VC3CoreHelper _vc3CoreHelper;
        /// <summary>
        /// Window asking the user to press a local button during some VC3 operations. It is created
        /// through the main form, shown on an action-required notification, and closed and nulled
        /// when the operation ends.
        /// </summary>
        private UserActionWindow _userActionWindow;

        /// <summary>
        /// Its values are compared with the integer asyncActionName that DatabaseManager passes to
        /// ConnectorInterfaceAsyncResultReturned, so they must match the numbers used when those
        /// actions are started.
        /// </summary>
        private enum ConnectorInterfaceActions
        {
            ImportMhz = 1,
            ExportMhz = 2,
        }
        #endregion

        #region EVENTS
        /// <summary>
        /// Static, and the constructor raises it, so a listener must subscribe before the first
        /// GetInstance call or it misses every percentage.
        /// </summary>
        internal static event ReportProgressEventHandler ReportInitProgress;
        #endregion

        #region 'PRIVATE' CONSTRUCTOR

        /// <summary>
        /// Private constructors.
        /// </summary>
        private ModuleCreator()
        {
            // Everything below runs inside this try. A failure at any step skips the remaining
            // steps, so later modules and event wiring are missing, and the failure is reported by
            // the catch.
            try
            {
                LogHelper.LogTiming("Start module creation");
                LogHelper.LogTiming("Connecting to DB....");
                // DB connection happens only for DB-based applications. An empty error message is
                // the success signal from ConnectDB.
                if (AppAttributes.IsDbBasedApplication)
                {
                    string errorMessage;
                    ConnectDB(out errorMessage);
                    if (string.IsNullOrEmpty(errorMessage))
                    {
                        LogHelper.LogTiming("Connected ok");
                    }
                    else
                    {
                        LogHelper.LogTiming(string.Format("Not connected : {0}", errorMessage));
                        // A non-empty message stops initialization here. Because it is a
                        // BTException, the catch shows it as it is rather than replacing it with
                        // the generic text.
                        throw new BTException("", string.Format("Unable connecting to DB : {0}", errorMessage));
                    }
                }
                RaiseReportInitProgress(25);

                LogHelper.LogTiming("Initialize Resource Managers....");
                //Common resource managers for first and second program screens will be initialized first.
                Localize.InitResManager();
                LogHelper.LogTiming("Common Resource Managers correctly initialized....");
                //Resource manager for devices will be initialized after the first one because they need its values
                AppAttributes.InitResManagers();
                // Device-type resource managers can be copied into Localize only after
                // AppAttributes.InitResManagers has built them.
                Localize.DeviceTypeResourceManagers = AppAttributes.GetDeviceTypeResManagers();

                LogHelper.LogTiming("Devices Resource Managers correctly initialized....");

                RaiseReportInitProgress(35);

                // The application type decides which data-flow helper is used. Only
                // PowerControllKeyO gets a VC3 core helper, and its events are wired right away.
                if (AppAttributes.ApplicationType == AppType.PowerControllKeyO)
                {
                    _multiProjectDataFlow = NoDeviceDefPlantDataFlowHelper.GetInstance();
                    _vc3CoreHelper = VC3CoreHelper.GetInstance();
                    AssignVC3CoreHelperEvents();
                }
                else
                {
                    _multiProjectDataFlow = PlantDataFlowHelper.GetInstance();
                }
                // Wiring happens after the helper has been chosen; AssignDataFlowEvents returns
                // early on a null helper.
                AssignDataFlowEvents();
                RaiseReportInitProgress(40);
                // Modules must exist before ManageEvent runs, because the Assign methods skip null
                // modules; swapping these calls would leave every GUI master and SVM event
                // unwired.
                CreateModules();
                RaiseReportInitProgress(75);
                ManageEvent();
                RaiseReportInitProgress(80);
                LogHelper.LogTiming("End module creation");
            }
            catch (Exception exception)
            {
                LogHelper.LogException(exception, "[ModuleCreator][ModuleCreator]");
                // The message shown depends on the failure. A BTException is shown as it is. Other
                // exceptions get the localized generic text when both resource managers are ready,
                // and a fixed English text otherwise, for example when the failure happens before
                // Localize.InitResManager has run. In every case CollectException then closes the
                // application.
                if (exception is BTException)
                {
                    CollectException(this, exception);
                }
                else if (Localize.CommonResManager != null && Localize.ApplicationResourceManager != null)
                {
                    CollectException(this, new BTException(Localize.GetString("err.UnableInitModules")));
                }
                else
                {
                    CollectException(this, new BTException("Error in Module Creator"));
                }
            }
        }

        /// <summary>
        /// Raising is skipped when no listener is attached, so construction works without a
        /// progress display.
        /// </summary>
        private void RaiseReportInitProgress(int value)
        {
            if (ReportInitProgress != null)
            {
                ReportInitProgress(value);
            }
        }

        /// <summary>
        /// Hands the built modules to AppHelper; it must run after GetInstance has finished.
        /// _svmModule may be null here for non-validation applications.
        /// </summary>
        internal void InitManagers()
        {
            AppHelper.InitManagers(this, _guiMasterModule,
                _multiProjectDataFlow, _svmModule);
        }

        /// <summary>
        /// Each configured path is a format string whose {0} placeholder is replaced by the
        /// application data folder. The steps depend on the application type. PowerControllKeyO
        /// first requests the library database instance. Both PowerControllKeyO and the
        /// Configurator connect the default MS Access database. PowerControllKeyO then calls VCInit
        /// twice, once for the default database and once for the configurator database, each with
        /// its own project path and working folder.
        /// </summary>
        private void ConnectDB(out string errorMessage)
        {
            errorMessage = string.Empty;
            // Repeats the caller's check so that ConnectDB can be called on its own without
            // touching any database.
            if (!AppAttributes.IsDbBasedApplication)
            {
                return;
            }
            string connString = string.Format(AppAttributes.ConnectionStr, AppFolderManager.AppDataFolder);
            string dbCataloguePath = string.Format(AppAttributes.DBCataloguePath, AppFolderManager.AppDataFolder);
            string dbPrjPath = string.Format(AppAttributes.DBPrjPath, AppFolderManager.AppDataFolder);
            if (AppAttributes.ApplicationType == AppType.PowerControllKeyO)
            {
                // Only requests the library database instance; the returned object is not kept.
                DatabaseManager.GetInstance(DatabaseManager.Databases.LIBRARY_DATABASE);
            }

            if (AppAttributes.ApplicationType == AppType.PowerControllKeyOConfigurator
                || AppAttributes.ApplicationType == AppType.PowerControllKeyO)
            {
                // errorMessage is passed by ref to this call and to both VCInit calls, so its
                // value after ConnectDB depends on what each of those calls writes into it.
                DatabaseManager.GetInstance().Connect(AppAttributes.ConnectionName, connString, AppAttributes.Provider
                                      , AppAttributes.Class, DataMangerCtrl.SqlType.MSAccess
                                      , AppAttributes.ProviderMetaDataKey, AppAttributes.DatabaseVersion, ref errorMessage);
            }
            
            if (AppAttributes.ApplicationType == AppType.PowerControllKeyO)
            {
                string dbPrj2Path = string.Format(AppAttributes.DBPrj2Path, AppFolderManager.AppDataFolder);
                string pathWorking = string.Format(AppAttributes.PathWorking, AppFolderManager.AppDataFolder);
                string pathWorking2 = string.Format(AppAttributes.PathWorking2, AppFolderManager.AppDataFolder);
                DatabaseManager.GetInstance().VCInit(dbCataloguePath, dbPrjPath, pathWorking, AppFolderManager.GetFolder(FolderTypes.LogFolder), LogManager.GetLogLevel(), ref errorMessage);
                DatabaseManager.GetInstance().VCInit(DatabaseManager.Databases.CONFIGURATOR_DATABASE, dbCataloguePath, dbPrj2Path, pathWorking2, AppFolderManager.GetFolder(FolderTypes.LogFolder), LogManager.GetLogLevel(), ref errorMessage);
            }
            
            // The async-result handler is hooked for every DB-based application type, not only the
            // ones that connect above.
            AssignDatabaseManagerEvents();
            DatabaseManager.GetInstance().PerfCheck = true;
        }

        /// <summary>
        /// Returns without hooking anything when DatabaseManager.GetInstance() gives null.
        /// </summary>
        private void AssignDatabaseManagerEvents()
        {
            if (DatabaseManager.GetInstance() == null)
            {
                return;
            }
            // Removes any earlier subscription first, so calling this method again still leaves
            // only one handler attached. Removal with a new delegate works because delegates to
            // the same target and method compare equal.
            UnssignDatabaseManagerEvents();

            DatabaseManager.GetInstance().ConnectorInterfaceAsyncResultReturned += new ConnectorInterfaceAsyncResultReturnedHandler(ModuleCreator_ConnectorInterfaceAsyncResultReturned);
        }

        /// <summary>
        /// Counterpart of AssignDatabaseManagerEvents, and also null-safe.
        /// </summary>
        private void UnssignDatabaseManagerEvents()
        {
            if (DatabaseManager.GetInstance() == null)
            {
                return;
            }

            DatabaseManager.GetInstance().ConnectorInterfaceAsyncResultReturned -= new ConnectorInterfaceAsyncResultReturnedHandler(ModuleCreator_ConnectorInterfaceAsyncResultReturned);
        }

        /// <summary>
        /// Routes plant and project name, status and XML changes from the data-flow helper to the
        /// controller. It does nothing when no helper was created.
        /// </summary>
        private void AssignDataFlowEvents()
        {
            if (_multiProjectDataFlow == null)
            {
                return;
            }

            // Unsubscribing first keeps a repeated call from attaching each handler twice.
            UnssignDataFlowEvents();
            
            _multiProjectDataFlow.PlantFileNameChanged += new PlantFileNameChangedEventHandler(_multiProjectDataFlow_PlantFileNameChanged);
            _multiProjectDataFlow.PlantFileStatusChanged += new PlantFileStatusChangedEventHandler(_multiProjectDataFlow_PlantFileStatusChanged);
            _multiProjectDataFlow.ProjectFileNameChanged += new ProjectFileNameChangedEventHandler(_multiProjectDataFlow_ProjectFileNameChanged);
            _multiProjectDataFlow.ProjectFileStatusChanged += new ProjectFileStatusChangedEventHandler(_multiProjectDataFlow_ProjectFileStatusChanged);
            _multiProjectDataFlow.DeviceServicePackMissing += new DeviceServicePackMissingEventHandler(_multiProjectDataFlow_DeviceServicePackMissing);
            _multiProjectDataFlow.ProjectXmlModified += new ProjectXmlModifiedHandler(_multiProjectDataFlow_ProjectXmlModified);
            _multiProjectDataFlow.ProjectNameModified += new PropertyModifiedHandler(_multiProjectDataFlow_ProjectNameModified);
        }

        /// <summary>
        /// Must remove exactly the set of handlers that AssignDataFlowEvents adds; Dispose calls it
        /// before the helper is disposed.
        /// </summary>
        private void UnssignDataFlowEvents()
        {
            if (_multiProjectDataFlow == null)
            {
                return;
            }

            _multiProjectDataFlow.PlantFileNameChanged -= new PlantFileNameChangedEventHandler(_multiProjectDataFlow_PlantFileNameChanged);
            _multiProjectDataFlow.PlantFileStatusChanged -= new PlantFileStatusChangedEventHandler(_multiProjectDataFlow_PlantFileStatusChanged);
            _multiProjectDataFlow.ProjectFileNameChanged -= new ProjectFileNameChangedEventHandler(_multiProjectDataFlow_ProjectFileNameChanged);
            _multiProjectDataFlow.ProjectFileStatusChanged -= new ProjectFileStatusChangedEventHandler(_multiProjectDataFlow_ProjectFileStatusChanged);
            _multiProjectDataFlow.DeviceServicePackMissing -= new DeviceServicePackMissingEventHandler(_multiProjectDataFlow_DeviceServicePackMissing);
            _multiProjectDataFlow.ProjectXmlModified -= new ProjectXmlModifiedHandler(_multiProjectDataFlow_ProjectXmlModified);
            _multiProjectDataFlow.ProjectNameModified -= new PropertyModifiedHandler(_multiProjectDataFlow_ProjectNameModified);
        }

        /// <summary>
        /// Static, so it does not depend on the singleton still being alive. Any asyncActionName
        /// other than the two enum values is ignored. For ImportMhz, parameters[0] must be the Guid
        /// passed when the import was started, otherwise the cast throws.
        /// </summary>
        private static void ModuleCreator_ConnectorInterfaceAsyncResultReturned(
            int asyncActionName, bool opSuccessfullyCompleted, bool opHasWarnings, 
            string opResult, List<object> parameters)
        {
            switch (asyncActionName)
            {
                case (int)ConnectorInterfaceActions.ImportMhz:
                    AppHelper.Controller.MhzImported(opSuccessfullyCompleted, opResult, opHasWarnings, (Guid)parameters[0]);
                break;
                
                case (int)ConnectorInterfaceActions.ExportMhz:
                    AppHelper.Controller.MhzExported(opSuccessfullyCompleted, opHasWarnings, opResult);
                break;
            }
        }

        /// <summary>
        /// Passes false as the last argument, whereas the GUI-originated project-name events below
        /// pass true.
        /// </summary>
        private void _multiProjectDataFlow_ProjectNameModified(Guid guid, string projectName)
        {
            AppHelper.Controller.SetProjectName(guid, projectName, false);
        }

        /// <summary>
        /// The device's entry in the plant XML is updated first. Validation-based applications then
        /// validate only this one device, with the changed paths and
        /// ValidationReason.ProjectImported; other applications just redraw the SDC.
        /// </summary>
        private void _multiProjectDataFlow_ProjectXmlModified(Guid guid, XmlDocument project, List<string> paths)
        {
            AppHelper.Controller.UpdateDeviceOnPlantXml(guid);
            if (AppAttributes.IsValidationBased)
            {
                List<Guid> changedGuidsDevices = new List<Guid>();
                changedGuidsDevices.Add(guid);
                AppHelper.Controller.Validate(changedGuidsDevices, paths, ValidationReason.ProjectImported);
            }
            else
            {
                AppHelper.Controller.RedrawSdc();
            }
        }

        /// <summary>
        /// Plant-level status change, forwarded as it is.
        /// </summary>
        private void _multiProjectDataFlow_PlantFileStatusChanged(ProjectStatus projectStatus)
        {
            AppHelper.Controller.SetProjectStatus(projectStatus);
        }

        private void _multiProjectDataFlow_PlantFileNameChanged(string fileName)
        {
            AppHelper.Controller.SetFileName(fileName);
        }

        /// <summary>
        /// Shows a warning whose localized text contains the device type that lacks a service pack;
        /// the user can only acknowledge it.
        /// </summary>
        private void _multiProjectDataFlow_DeviceServicePackMissing(string deviceType)
        {
            System.Windows.MessageBox.Show(Localize.GetString("message.missingServicePack", deviceType)
                , AppAttributes.SoftwareFriendlyName
                , MessageBoxButton.OK, MessageBoxImage.Warning);
        }

        /// <summary>
        /// The project guid is ignored, so project-level and plant-level status changes reach the
        /// controller in the same way.
        /// </summary>
        private void _multiProjectDataFlow_ProjectFileStatusChanged(ProjectStatus projectStatus, Guid guid)
        {
            AppHelper.Controller.SetProjectStatus(projectStatus);
        }

        /// <summary>
        /// As with the status handler, the guid is not used; the file name alone is forwarded.
        /// </summary>
        private void _multiProjectDataFlow_ProjectFileNameChanged(string fileName, Guid guid)
        {
            AppHelper.Controller.SetFileName(fileName);
        }

        /// <summary>
        /// MaxValue starts the progress text display and Progress updates it. Any other
        /// ProgressEventType is ignored.
        /// </summary>
        private void _vc3CoreHelper_ProgressEventNotified(ProgressEventType type, string value, string optionalText, bool showMaxValue)
        {
            switch (type)
            {
                case ProgressEventType.MaxValue:
                    AppHelper.Controller.ShowProgressText(value, optionalText);
                    break;
                case ProgressEventType.Progress:
                    AppHelper.Controller.ReportProgressText(value, optionalText, showMaxValue);
                    break;
            }
        }
        
        /// <summary>
        /// Performs three independent steps: it logs a non-empty message to project validity, opens
        /// the action window when an operation needs a local button press, and restores the GUI
        /// when the operation ends.
        /// </summary>
        private void _vc3CoreHelper_EventNotified(string operation, Severity severity, bool isVC3CoreCallback, bool isEndExecute, bool isActionRequired, bool isNoCallback, bool isAbortOrError, BTDevice currentDevice, string message)
        {
            // The log line is built from a format with four slots: the time as HH:mm:ss, the
            // device code, the device ID_RT, and the message. For example, with no current device
            // both the code and the ID slots show the localized "not available" text. Callback
            // messages are first wrapped in their own localized template.
            if (message != string.Empty)
            {
                string now = DateTime.Now.ToString("HH:mm:ss");
                string logTag = currentDevice == null ? Localize.GetString("errorLog.message.na") : currentDevice.Code;
                string logIdRt = currentDevice == null ? Localize.GetString("errorLog.message.na") : currentDevice.ID_RT_Device.ToString();
                string logMessage = isVC3CoreCallback ? Localize.GetString("errorLog.message.vc3CoreCallBack", message) : message;
                string completeLogMessage = string.Format(Localize.GetString("errorLog.message"), now, logTag, logIdRt, logMessage);
                AppHelper.Controller.AddMessageInProjectValidity(severity, completeLogMessage);
            }

            // Only the three button-driven operations use the action window; for any other
            // operation the isActionRequired flag has no effect here.
            if (isActionRequired)
            {
                if (operation == "sendConfigByButton"
                    || operation == "diagnosisByButton"
                    || operation == "scan")
                {
                    SafeOpenActionWindow();
                }
            }

            //An operation is really ended when isEndExecute == true 
            //or if plugin doesn't have to wait for a callback (for example the "stop operation")
            if (isEndExecute || isNoCallback)
            {
                // Re-enables exactly the menu items that ExecuteStarted disabled and disables the
                // abort items again, so the two lists must be kept identical when menu keys are
                // added.
                AppHelper.Controller.SetVC3CoreTaskUnlockMethod();
                AppHelper.Controller.PartialUnlockMenuGUI(new List<string>() { "file", "edit"
                                                    , "view", "language"
                                                    , "info"
                                                    , "sendConfig", "sendConfigBtn"
                                                    , "diagnosis", "diagnosisBtn"
                                                    , "scanAutomation"
                                                    , "scanThermoregulation"
                                                    , "scanAutomationBtn"
                                                    , "scanThermoregulationBtn"
                                                    , "test"
                                                    , "rooms"
                                                    , "newScan"});
                AppHelper.Controller.PartialLockMenuGUI(new List<string>() { "abort", "abort2" });
                AppHelper.Controller.ChangePlantMenuItemStates();
                // Ends the indeterminate progress bar started in ExecuteStarted and hides any
                // progress text shown through ProgressEventNotified.
                AppHelper.Controller.StopProgressBarWait();
                AppHelper.Controller.HideProgressText();
                // Closes and discards the action window for the same three operations that may
                // have opened it.
                if (operation == "sendConfigByButton"
                    || operation == "diagnosisByButton"
                    || operation == "scan")
                {
                    SafeCloseActionWindow();
                }
                // The end of the operation is reported per device, so it is skipped when the
                // notification carries no device.
                if (currentDevice != null)
                {
                    AppHelper.Controller.NotifyVC3CoreEndOperation(currentDevice.ID_RT_Device, isAbortOrError);
                }
            }
        }

        /// <summary>
        /// Passes through the helper's choice of whether to show the VC3 task as working during the
        /// save.
        /// </summary>
        private void _vc3CoreHelper_ForceSaveRequested(bool showVC3CoreTaskWorking)
        {
            AppHelper.Controller.ForceSave(showVC3CoreTaskWorking);
        }

        /// <summary>
        /// Does nothing when no window exists, so an operation that ends without a window having
        /// been created is handled.
        /// </summary>
        private void SafeCloseActionWindow()
        {
            if (_userActionWindow != null)
            {
                // Closing is run through the window's own SafeUpdateUI rather than called
                // directly.
                _userActionWindow.SafeUpdateUI(new SafeUpdateUICallerMultiParams(CloseActionWindow));
            }
        }

        /// <summary>
        /// Expects _userActionWindow to exist already; ExecuteStarted arranges its creation for the
        /// same three operations.
        /// </summary>
        private void SafeOpenActionWindow()
        {
            _userActionWindow.SafeUpdateUI(new SafeUpdateUICallerMultiParams(OpenActionWindow));
        }

        /// <summary>
        /// The window is created through the main form's SafeUpdateUI because it is built with the
        /// main form as its owner.
        /// </summary>
        private void SetCreateActionWindow()
        {
            GlobalProperties.MainForm.SafeUpdateUI(new SafeUpdateUICallerMultiParams(CreateActionWindow));
        }

        /// <summary>
        /// The args are not used; the method only has the signature that
        /// SafeUpdateUICallerMultiParams needs.
        /// </summary>
        private void OpenActionWindow(params object[] args)
        {
            if (_userActionWindow != null)
            {
                _userActionWindow.Show();
            }
        }

        /// <summary>
        /// Besides closing the window, it detaches the abort handler and clears the field, so the
        /// next button-driven operation creates a fresh window.
        /// </summary>
        private void CloseActionWindow(params object[] args)
        {
            if (_userActionWindow != null)
            {
                _userActionWindow.Close();
                _userActionWindow.AbortClicked -= new EventHandler(_userActionWindow_AbortClicked);
                _userActionWindow = null;
            }
        }

        /// <summary>
        /// Builds the window with localized header and text and wires its abort button, which sends
        /// the same abort command as the GUI's abort request.
        /// </summary>
        private void CreateActionWindow(params object[] args)
        {
            _userActionWindow = new UserActionWindow(GlobalProperties.MainForm
                            , Localize.GetString("messages.pressLocalButton.header")
                            , Localize.GetString("messages.pressLocalButton"));
            _userActionWindow.AbortClicked += new EventHandler(_userActionWindow_AbortClicked);
            
        }

        private void _vc3CoreHelper_ExecuteStarted(string operation)
        {
            // Locks the GUI for the VC3 task; SetVC3CoreTaskUnlockMethod in the EventNotified end
            // branch is its counterpart.
            AppHelper.Controller.SetVC3CoreTaskLockMethod();

            //ENG. Default: disable all user activities but abortMenuAndButton
            AppHelper.Controller.PartialLockMenuGUI(new List<string>() { "file", "edit"
                                                    , "view", "language"
                                                    , "info"
                                                    , "sendConfig", "sendConfigBtn"
                                                    , "diagnosis", "diagnosisBtn"
                                                    , "scanAutomation"
                                                    , "scanThermoregulation"
                                                    , "scanAutomationBtn"
                                                    , "scanThermoregulationBtn"
                                                    , "test"
                                                    , "rooms"
                                                    , "newScan"});
            // The abort items are the only ones enabled while an operation runs.
            AppHelper.Controller.PartialUnlockMenuGUI(new List<string>() { "abort", "abort2" });

            // Indeterminate mode with -1 as the maximum, since the operation's length is unknown
            // when it starts.
            AppHelper.Controller.StartProgressBarWait(TimeConsumingTaskMode.Indeterminate, -1);
            if (operation == "sendConfigByButton"
                || operation == "diagnosisByButton"
                || operation == "scan")
            {
                // A window left over from an earlier operation is reused instead of being
                // replaced.
                if (_userActionWindow == null)
                {
                    SetCreateActionWindow();
                }
            }
        }

        /// <summary>
        /// Static. All three targets receive the connection state, but only the plant manager also
        /// receives the device id.
        /// </summary>
        private static void _vc3CoreHelper_ConnectionStateChanged(bool isPlantConnected, string idDevice)
        {
            //ENG. Change connection state on all plugin
            AppHelper.Controller.SetConnectionStateToConnManager(isPlantConnected);
            AppHelper.Controller.SetConnectionStateToSCSScanner(isPlantConnected);
            AppHelper.Controller.SetConnectionStateToPlantManager(isPlantConnected, idDevice);
            AppHelper.Controller.ChangePlantMenuItemStates();
        }

        /// <summary>
        /// Sends the abort command with no operation variables and no device, exactly as
        /// _guiMasterModule_AbortRequested does.
        /// </summary>
        private void _userActionWindow_AbortClicked(object sender, EventArgs e)
        {
            _vc3CoreHelper.Execute("abort", new List<string>(), null);
        }

        /// <summary>
        /// The GUI master is built before the SVM module; its creation reports 65, between the 40
        /// and 75 raised around this call.
        /// </summary>
        private void CreateModules()
        {
            LogHelper.LogTiming("Creating modules...");
            CreateGuiMasterModule();
            CreateSVMModule();
            LogHelper.LogTiming("Modules created correctly!");
        }

        /// <summary>
        /// Instantiate GuiMasterModule.
        /// </summary>
        private void CreateGuiMasterModule()
        {
            // Any existing GUI master is disposed and unwired first, so rebuilding does not keep
            // an old instance or its handlers alive.
            DisposeGuiMasterModule();
            LogHelper.LogTiming("Creating GuiMaster...");
            // ImagePath is passed unchanged when it is null or empty and is combined with the data
            // folder otherwise; for example "img" becomes the data folder's img subfolder. The
            // factory returns a general module that is cast to GUIMasterManager.
            _guiMasterModule = (GUIMasterManager)new GUIMasterFactory().GetModule(ThemeHelper.ThemeParser, AppParamsHelper.GetAppAttributes(), AppAttributes.TextID
                                                                , AppAttributes.IsValidationBased, AppAttributes.ApplicationType, AppAttributes.VisualMode
                                                                , string.IsNullOrEmpty(AppAttributes.ImagePath) ? AppAttributes.ImagePath : Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.ImagePath)
                                                                , AppFolderManager.AppDataFolder, AppAttributes.GuiMasterXmlFileName, BuildContructorParams());
            RaiseReportInitProgress(65);
            LogHelper.LogTiming("GuiMaster created!");

            // The three listed application types get a 900-wide main form; any other type keeps
            // the width the factory set.
            switch (AppAttributes.ApplicationType)
            {
                case AppType.PowerControllKeyO:
                case AppType.PowerControllKeyOConfigurator:
                    _guiMasterModule.GetGuiMasterForm().Width = 900;
                    break;
                case AppType.KeyOLibrary:
                    _guiMasterModule.GetGuiMasterForm().Width = 900;
                    break;
            }
           
            LogHelper.LogTiming("GuiMaster module created!");
        }

        /// <summary>
        /// Collects named settings for the GUI master's components. The relative resource paths are
        /// passed without being combined with the data folder. plantManagerXmlFileName is null when
        /// no plant manager XML is configured, and absolute otherwise.
        /// </summary>
        private Dictionary<string, object> BuildContructorParams()
        {
            Dictionary<string, object> constructorParams = new Dictionary<string, object>();
            constructorParams.Add("themeParser", ThemeHelper.ThemeParser);
            constructorParams.Add("language", AppAttributes.Language);
            constructorParams.Add("resManager", Localize.ApplicationResourceManager);
            constructorParams.Add("plantDataFlowHelper", _multiProjectDataFlow);
            constructorParams.Add("logLevel", LogHelper.GetLogLevel());
            constructorParams.Add("logger", LogHelper.GetLogger);
            constructorParams.Add("logPath", AppFolderManager.GetFolder(FolderTypes.LogFolder));
            string plantManagerXmlPath = string.IsNullOrEmpty(AppAttributes.PlantManagerXmlFileName) ? null : Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.PlantManagerXmlFileName);
            constructorParams.Add("plantManagerXmlFileName", plantManagerXmlPath);
            constructorParams.Add("basePath", AppFolderManager.AppDataFolder);
            constructorParams.Add("dictOwnerIdDescriptionKey", AppAttributes.DictOwnerIdDescriptionKey);
            constructorParams.Add("textId", AppAttributes.TextID);

            // The d suffix stores a boxed double, so a reader that casts the entry to double
            // succeeds; a boxed int would throw on that cast.
            constructorParams.Add("DeviceSelectorCardSize", 120d);
            constructorParams.Add("DeviceSelectorConfigurationFile", "res\\xml\\DS\\configuration.xml");
            constructorParams.Add("DeviceSelectorImageFolder", "res\\img\\DS");
            constructorParams.Add("DeviceSelectorMostUsedFile", "res\\xml\\DS\\mostUsedDevices.xml");

            constructorParams.Add("ColumnVisibilityFile", "res\\xml\\PM\\configuration.xml");
            constructorParams.Add("PlantManagerImageFolder", "res\\img\\DS");

            constructorParams.Add("SCSScannerConfigurationFile", "res\\xml\\SCS\\configuration.xml");
            constructorParams.Add("SCSScannerImageFolder", "res\\img\\DS");

            constructorParams.Add("projectViewImageFolder", "res\\img\\DS");
            constructorParams.Add("keyOConfigImageFolder", "res\\img\\DS");
            constructorParams.Add("KeyOConfigConfigurationFile", "res\\xml\\KO\\configuration.xml");

            constructorParams.Add("UPNPSearcherConfigurationFile", "res\\xml\\UPNP\\configuration.xml");

            // Connection string for the localization database, built by concatenation from the
            // localization folder, the database name and the configured password.
            constructorParams.Add("BackOfficeConnectionString", "data source=" + Path.Combine(AppFolderManager.LocalizationDbFolder, AppAttributes.LocDbName) + ";password=" + AppAttributes.DbLocPwd);
            return constructorParams;
        }

        /// <summary>
        /// Instantiate SVMModule.
        /// </summary>
        private void CreateSVMModule()
        {
            // SVM exists only for validation-based applications. A null rule path stops creation,
            // leaving _svmModule null; an empty path is not checked here and would be combined
            // with the data folder.
            if (AppAttributes.IsValidationBased)
            {
                string plantRulesXml = (AppAttributes.PlantRulesXml == null)
                                           ? null
                                           : Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.PlantRulesXml);
                string validRulesXml = (AppAttributes.MultiProjectValidationXml == null)
                                           ? null
                                           : Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.MultiProjectValidationXml);

                if (plantRulesXml == null || validRulesXml == null)
                {
                    return;
                }
                LogHelper.LogTiming("Creating Svm module...");
                // The factory returns a general module that is cast to SVM; it receives both rule
                // files plus the per-device rules and resource managers.
                _svmModule = (CalraVia.SVM.SVM)new SVMFactory().GetModule(plantRulesXml, validRulesXml, 
                    AppAttributes.GetDeviceTypeRules(), AppAttributes.GetDeviceTypeResManagers()
                    , AppAttributes.Language
                    , Localize.ApplicationResourceManager);
                LogHelper.LogTiming("Svm module created!");
            }
        }

        /// <summary>
        /// Reached only from the upnpSearcher ValidationCompleted case of GMCEventRaised.
        /// </summary>
        private void UPNPSearcherUserControlGUI_ValidationCompleted(CalraVia.Core.Validation.ProjectsValidity.ProjectValidity projectValidity)
        {
            AppHelper.Controller.SetProjectValidity(projectValidity);
        }

        #endregion

        #region PUBLIC METHODS
        
        /// <summary>
        /// The constructor runs inside the lock, so a second caller waits until initialization has
        /// finished instead of seeing a half-built instance.
        /// </summary>
        internal static ModuleCreator GetInstance()
        {
            lock (_lockObj)
            {
                if (_instance == null)
                {
                    _instance = new ModuleCreator();
                }
                return _instance;
            }
        }

        /// <summary>
        /// Drops the reference only; it does not call Dispose, so modules stay alive unless Dispose
        /// ran first. The next GetInstance builds a new instance.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        #endregion

        #region GUIMASTER EVENTS

        /// <summary>
        /// Returns the controller's answer to the GUI master.
        /// </summary>
        private bool _guiMasterModule_CheckDevicesRequested(List<string> devicesCodes)
        {
            return AppHelper.Controller.CheckIfDevicesAreManaged(devicesCodes);
        }

        /// <summary>
        /// param is converted with as IList, so a value of any other type reaches AddDraggedDevices
        /// as null.
        /// </summary>
        private void _guiMasterModule_AddDevicesRequested(object sender, object param)
        {
            AppHelper.Controller.AddDraggedDevices(param as IList);
        }

        /// <summary>
        /// The back office is created before it is shown each time it is requested.
        /// </summary>
        private void _guiMasterModule_ShowBackOfficeRequested(object sender, object param)
        {
            AppHelper.Controller.CreateBackOffice();
            AppHelper.Controller.ShowBackOffice();
        }

        private void _guiMasterModule_HideBackOfficeRequested(object sender, object param)
        {
            AppHelper.Controller.CloseBackOffice();
        }

        private void _guiMasterModule_CheckUpdatesRequested(object sender, object param)
        {
            AppHelper.Controller.ExecuteUpdateCheck(false);
        }

        private void _guiMasterModule_MhzImportRequested(object sender, object param)
        {
            AppHelper.Controller.MhzImportAsynch();
        }

        private void _guiMasterModule_MhzExportRequested(object sender, object param)
        {
            AppHelper.Controller.MhzExportAsynch();
        }

        /// <summary>
        /// Locks the GUI with false as the argument and starts the progress bar in the mode and
        /// with the maximum the component requested, then reports the event as handled.
        /// </summary>
        private static EventAssignmentStatus _guiMasterModule_GMCTimeConsumingTaskStartedEventRaised(string gmcKey, string taskId, TimeConsumingTaskMode timeConsumingTaskMode, int maxProgressValue)
        {
            LogManager.Log(String.Format("\n>>> GMC TIME-CONSUMING TASK STARTED RAISED gmckey: {0} | taskId: {1} | timeConsumingTaskMode: {2} | maxProgressValue: {3}", gmcKey, taskId, timeConsumingTaskMode, maxProgressValue));
            AppHelper.Controller.LockGUI(false);
            AppHelper.Controller.StartProgressBarWait(timeConsumingTaskMode, maxProgressValue);
            return EventAssignmentStatus.Assigned;
        }

        /// <summary>
        /// Only moves the progress bar; the GUI stays locked until the task-ended event.
        /// </summary>
        private static EventAssignmentStatus _guiMasterModule_GMCTimeConsumingTaskProgressReportedEventRaised(string gmcKey, string taskId, int progressValue)
        {
            LogManager.Log(String.Format("\n>>> GMC TIME-CONSUMING PROGRESS REPORTED RAISED gmckey: {0} | taskId: {1} | progressValue: {2}", gmcKey, taskId, progressValue));
            AppHelper.Controller.ReportProgressBar(progressValue);
            return EventAssignmentStatus.Assigned;
        }

        /// <summary>
        /// Always unlocks the GUI and stops the progress bar. In addition, only plantManager3's
        /// AddDevices task hands its result, cast to IList, to the device selector's most-used
        /// list.
        /// </summary>
        private static EventAssignmentStatus _guiMasterModule_GMCTimeConsumingTaskEndedEventRaised(string gmcKey, string taskId, object returnedObject)
        {
            LogManager.Log(String.Format("\n>>> GMC TIME-CONSUMING TASK ENDED RAISED gmckey: {0} | taskId: {1}", gmcKey, taskId));
            AppHelper.Controller.UnlockGUI();
            AppHelper.Controller.StopProgressBarWait();
            switch (gmcKey)
            {
                case "plantManager3":
                    switch (taskId)
                    {
                        case "AddDevices":
                            AppHelper.Controller.AddMostUsedDevicesToDeviceSelector((IList)returnedObject);
                            break;
                    }
                    break;
            }
            return EventAssignmentStatus.Assigned;
        }

        /// <summary>
        /// VC3 commands from the GUI master carry no device; the executeRequired GMC event is the
        /// path that passes one.
        /// </summary>
        private void _guiMasterModule_VC3CoreExecuteRequired(string operation, List<string> operationVar)
        {
            _vc3CoreHelper.Execute(operation, operationVar, null);
        }

        /// <summary>
        /// Logs the message and forwards the exception to the controller rather than to this
        /// class's CollectException.
        /// </summary>
        private static EventAssignmentStatus _guiMasterModule_GMCErrorEventRaised(string gmcKey, object sender, Exception exception)
        {
            LogManager.Log(String.Format("\n>>> GMC ERROR RAISED gmckey: {0} | exception: {1}", gmcKey, exception.Message));
            AppHelper.Controller.CollectException(sender, exception);
            return EventAssignmentStatus.Assigned;
        }

        /// <summary>
        /// Two-stage dispatch. The first switch matches the component key and event key, and a case
        /// that returns ends handling. A case that breaks falls through to the second switch, which
        /// matches the event key alone for any component, and unmatched events return NotAssigned
        /// with returnValue null. For example, "sdc" with "ProjectModified" is not matched first
        /// and is handled by the second switch, while "sdc" with "btRdStarted" notifies the
        /// behaviour manager, breaks, matches nothing in the second switch and returns NotAssigned.
        /// </summary>
        private EventAssignmentStatus _guiMasterModule_GMCEventRaised(string gmcKey, string eventKey, Dictionary<string, object> parameters, out object returnValue)
        {
            LogManager.Log(String.Format("\n>>> GMC EVENT RAISED gmckey: {0} | eventKey: {1}", gmcKey, eventKey));
            returnValue = null;

            switch (gmcKey)
            {
                case "sdc":
                    switch (eventKey)
                    {
                        case "btRdStopped":
                        case "btRdStarted":
                        case "btWpStopped":
                        case "btWpStarted":
                        case "curveStarted":
                        case "curveStopped":
                        case "valuesMonitorStarted":
                        case "valuesMonitorStopped":
                            // The eight start and stop keys are passed through by name, so the
                            // behaviour manager sees which component started or stopped.
                            AppHelper.Controller.NotifyComponentStartedOrStoppedToSpecificBehavior(eventKey);
                            break;
                        case "StepChanged":
                                // The old step values are cast to int? and may be null. The new
                                // step index and id are cast to int and must be present and
                                // non-null, or the event fails.
                                int? oldStepIndex = (int?)parameters["OldStepIndex"];
                                int? oldStepId = (int?)parameters["OldStepId"];
                                int newStepIndex = (int)parameters["NewStepIndex"];
                                int newStepId = (int)parameters["NewStepId"];
                                AppHelper.Controller.NotifyStepChangedToSpecificBehavior(oldStepIndex, oldStepId, newStepIndex, newStepId);
                            break;
                        case "TrySavingRequired":
                            // The answer to TrySavingRequired is always true.
                            returnValue = true;
                            return EventAssignmentStatus.Assigned;

                        case "GetDataForControl":
                            object renderingMode = parameters["renderingMode"];
                            // The renderingMode object is passed through without inspection.
                            returnValue = SpecificBehaviorsManager.GetInstance().GetDataForControl(renderingMode);
                            return EventAssignmentStatus.Assigned;

                        case "sdcClosed":
                            AppHelper.Controller.EndConfigureDevice();
                            return EventAssignmentStatus.Assigned;
                        // Acknowledged without doing anything, so the component treats it as
                        // handled.
                        case "createLocalizerEvent":
                            return EventAssignmentStatus.Assigned;
                        case "askManageLocalizerEvent":
                            returnValue = AskManageLocalizer();
                            return EventAssignmentStatus.Assigned;
                        case "askIsLocalizerMonoLangEvent":
                            // Uses the data-flow helper's current device attribute; the result is
                            // returned to the component as returnValue.
                            returnValue = LocalizerDbManager.GetInstance().AskIsDeviceMonoLang(_multiProjectDataFlow.CurrentDeviceAttribute);
                            return EventAssignmentStatus.Assigned;
                        case "getPossibleLangsForDeviceEvent":
                            returnValue = AppHelper.Controller.GetPossibleLangsForDevice();
                            return EventAssignmentStatus.Assigned;
                        case "getCurrentDeviceLangCodeEvent":
                            returnValue = GetCurrentDeviceLangCode();
                            return EventAssignmentStatus.Assigned;
                        case "getCurrentDeviceDefaultLangPackCodeEvent":
                            // The language code comes from the defaultLangPackCodeLanguagePar
                            // entry and must be a string.
                            returnValue = GetCurrentDeviceDefaultLangPackCode((string)parameters["defaultLangPackCodeLanguagePar"]);
                            return EventAssignmentStatus.Assigned;
                        case "isCurrentDeviceSettedEvent":
                            returnValue = IsCurrentDeviceSetted();
                            return EventAssignmentStatus.Assigned;
                        case "getPackagesByLangEvent":
                            returnValue = LocalizerDbManager.GetInstance().GetPackagesByLanguage(_multiProjectDataFlow.CurrentDeviceAttribute, (string)parameters["getPackagesByLangCodePar"]);
                            return EventAssignmentStatus.Assigned;
                        case "changeLocalizationEvent":
                            // changeLocalizationLangPackIdPar must be a boxed int;
                            // ChangeLocalization handles its own errors.
                            ChangeLocalization((int)parameters["changeLocalizationLangPackIdPar"]);
                            return EventAssignmentStatus.Assigned;
                        case "getManageLocalizationEvent":
                            returnValue = GetManageLocalization();
                            return EventAssignmentStatus.Assigned;

                        case "getLangPackId":
                            // Looks up the language package id for the given linguistic group
                            // number of the current device.
                            returnValue = GetLangPackId((int)(parameters["GetLangPackId_GLPar"]));
                            return EventAssignmentStatus.Assigned;

                        case "getLangPackGl":
                            returnValue = LocalizerDbManager.GetInstance().GetLangPackGlByIdPackage((int)(parameters["GetLangPackGL_IdPar"]));
                            return EventAssignmentStatus.Assigned;

                        case "GetMainForm":
                            // Gives the component the GUI master form, for example to own dialogs.
                            returnValue = _guiMasterModule.GetGuiMasterForm();
                            return EventAssignmentStatus.Assigned;

                        case "updVMInterface":
                            AppHelper.Controller.UpdateCustomErrors();
                            return EventAssignmentStatus.Assigned;

                        // Acknowledged with no action.
                        case "WriteableParametersRequested":
                            return EventAssignmentStatus.Assigned;

                        default:
                            break;
                    }
                    break;
                case "plantManager":
                case "plantManager3":
                    switch (eventKey)
                    {
                        case "RemoveDevice":
                            // The devices are reduced to their guids before removal; false is
                            // passed as the second argument.
                            List<Device> devices = (List<Device>)parameters["devices"];
                            List<Guid> guids = devices.Select(dev => dev.Guid).ToList();
                            AppHelper.Controller.RemoveDevices(guids, false);
                            return EventAssignmentStatus.Assigned;

                        case "DeviceConfigurationRequired":
                            // Configures the device whose guid the plant manager supplied, unlike
                            // the menu command, which passes no guid.
                            AppHelper.Controller.DoConfigureDevice((Guid)parameters["guid"]);
                            return EventAssignmentStatus.Assigned;

                        // Handled the same way as ProjectNameChanged below, with true as the last
                        // argument, unlike the data-flow rename handler.
                        case "OnProjectNameChanged":
                            AppHelper.Controller.SetProjectName((Guid)parameters["guid"]
                                , (string)parameters["projectName"], true);
                            return EventAssignmentStatus.Assigned;

                        // Acknowledged with no action.
                        case "DeviceNameChanged":
                            return EventAssignmentStatus.Assigned;

                        case "ProjectNameChanged":
                            AppHelper.Controller.SetProjectName((Guid)parameters["guid"]
                                , (string)parameters["projectName"], true);
                            return EventAssignmentStatus.Assigned;

                        case "DevicePropertyChanged":
                            AppHelper.Controller.UpdateDevice((Device)parameters["param"]);
                            return EventAssignmentStatus.Assigned;

                        case "DeviceSelectionChanged":
                            // Updates menu states from the selection mode and selected devices.
                            // PowerControllKeyO also sends the same selection to KOConfig.
                            AppHelper.Controller.ChangePlantMenuItemStates((DeviceSelectionModes)parameters["deviceSelectionMode"]
                                , (List<BTDevice>)parameters["selectedDevices"]);
                            if (AppAttributes.ApplicationType == AppType.PowerControllKeyO)
                            { AppHelper.Controller.SetDataToKOConfig((DeviceSelectionModes)parameters["deviceSelectionMode"]
                                , (List<BTDevice>)parameters["selectedDevices"]); }
                            return EventAssignmentStatus.Assigned;

                        case "DeviceListChanged":
                            // The device count is read from either a List of BTDevice or an
                            // ObservableCollection of Device; any other value leaves it at 0. For
                            // example, an ObservableCollection holding 3 devices gives 3.
                            int count = 0;
                            if (parameters["devices"] is List<BTDevice>)
                            {
                                count = ((List<BTDevice>)parameters["devices"]).Count;
                            }
                            else if (parameters["devices"] is ObservableCollection<Device>)
                            {
                                count = ((ObservableCollection<Device>)parameters["devices"]).Count;
                            }
                            AppHelper.Controller.ChangePlantMenuItemStates(count);
                            // The project view is refreshed manually only when it is not
                            // data-bound; the plant is then marked as modified.
                            if (!AppHelper.Controller.IsProjectViewBinded)
                            {
                                AppHelper.Controller.UpdateManuallyProjectView();
                            }
                            AppHelper.Controller.SetModifiedPlantStatus();
                            return EventAssignmentStatus.Assigned;

                        case "DeviceImportationRequired":
                            AppHelper.Controller.ImportDevice();
                            return EventAssignmentStatus.Assigned;

                        case "DeviceExportationRequired":
                            // Passing null makes ExportDevice use its defaults: show the dialog
                            // and recover disabled items.
                            ExportDevice(null);
                            return EventAssignmentStatus.Assigned;
                    }
                    break;
                case "validityManager":
                    switch (eventKey)
                    {
                        case "VMValidityItemDoubleClick":
                            // The ValidityItem under the cursor comes from the item entry.
                            AppHelper.Controller.ValidityItemDoubleClicked((ValidityItem)parameters["item"]);
                            return EventAssignmentStatus.Assigned;          
                        case "VMValidityItemStepEnabled":
                            // returnValue is the controller's answer for the item.
                            returnValue = AppHelper.Controller.ValidityItemStepEnabled((ValidityItem)parameters["item"]);
                            return EventAssignmentStatus.Assigned;
                    }
                    break;

                case "upnpSearcher":
                    switch (eventKey)
                    {
                        case "ValidationCompleted":
                            // projectValidity must be a ProjectValidity; it is forwarded to the
                            // controller.
                            UPNPSearcherUserControlGUI_ValidationCompleted((CalraVia.Core.Validation.ProjectsValidity.ProjectValidity)parameters["projectValidity"]);
                            return EventAssignmentStatus.Assigned;

                        default:
                            break;
                    }
                    break;
                case "BackOffice":
                    switch (eventKey)
                    {
                        case "BackOfficeCloseEvent":
                            // Back office closing from inside the component uses the same
                            // controller call as the menu's hide command.
                            AppHelper.Controller.CloseBackOffice();
                            return EventAssignmentStatus.Assigned;

                        default:
                            break;
                    }
                    break;
                case "projectView":
                    switch (eventKey)
                    {
                        case "itemSelected":
                            // The same parameter dictionary is passed on to both the plant manager
                            // selection and KOConfig.
                            AppHelper.Controller.SelectDeviceInPlantManager(parameters);
                            AppHelper.Controller.UpdateKOConfigSelectedKeyObject(parameters);
                            return EventAssignmentStatus.Assigned;

                        case "plantUpdated":
                            // Same refresh and modified flag as the plant manager's
                            // DeviceListChanged.
                            if (!AppHelper.Controller.IsProjectViewBinded)
                            {
                                AppHelper.Controller.UpdateManuallyProjectView();
                            }
                            AppHelper.Controller.SetModifiedPlantStatus();

                            //Eng-Note: needed update KOConfig after change bus
                            if (parameters.ContainsKey("isBusChanged") && parameters.ContainsKey("isBusChanged"))
                            {
                                AppHelper.Controller.UpdateKOConfigAfterBusChange();
                            }
                            return EventAssignmentStatus.Assigned;

                        default:
                            break;
                    }
                    break;
                case "keyOConfig":
                    switch (eventKey)
                    {
                        // Same manual refresh and modified flag as projectView's plantUpdated,
                        // without the bus-change step.
                        case "deviceUpdated":
                            if (!AppHelper.Controller.IsProjectViewBinded)
                            {
                                AppHelper.Controller.UpdateManuallyProjectView();
                            }
                            AppHelper.Controller.SetModifiedPlantStatus();

                            return EventAssignmentStatus.Assigned;
                        default:
                            break;
                    }
                    break;
                case "scsScanner":
                    switch (eventKey)
                    {
                        case "SCSScannerImportDevices":
                            // The scanner's devices must be a List of BTDevice.
                            AppHelper.Controller.AddDevicesToPlant((List<BTDevice>)parameters["devices"]);
                            return EventAssignmentStatus.Assigned;
                        case "SCSScannerResetRequired":
                            // Resets the secondary plant when the scanner requests it.
                            AppHelper.Controller.ResetSecondaryPlant();
                            return EventAssignmentStatus.Assigned;
                        default:
                            break;
                    }
                    break;

                default:
                    break;
            }

            // Handles events that mean the same for every component, reached only when the first
            // switch did not return.
            switch (eventKey)
            {
                case "ProjectModified":
                    AppHelper.Controller.ProjectModifiedByGuiMasterComponent(parameters);
                    return EventAssignmentStatus.Assigned;

                case "projectResxModified":
                    AppHelper.Controller.ProjectResxModifiedByGuiMasterComponent(parameters);
                    return EventAssignmentStatus.Assigned;
                case "executeRequired":
                    // operation, operationVar and device are read from the parameters; device may
                    // be null, which the other Execute callers also pass.
                    _vc3CoreHelper.Execute((string)parameters["operation"], (List<string>)parameters["operationVar"], (BTDevice)parameters["device"]);
                    return EventAssignmentStatus.Assigned;
                case "ForceSaveRequested":
                    // Unlike the VC3 force-save handler, this always passes false.
                    AppHelper.Controller.ForceSave(false);
                    return EventAssignmentStatus.Assigned;
                default:
                    break;
            }

            // Tells the GUI master that nothing handled the event.
            return EventAssignmentStatus.NotAssigned;
        }

        private void _guiMasterModule_AppInfoRequested(object sender, object param)
        {
            AppHelper.Controller.ShowApplicationInfo(sender);
        }

        private void _guiMasterModule_ShowSupportedVersionsRequested(object sender, object param)
        {
            AppHelper.Controller.ShowSupportedVersions();
        }

        /// <summary>
        /// The return value tells the GUI master whether closing may go on. It is false only when
        /// the user cancels the save. After an exception it is still true, and CollectException
        /// also closes the application.
        /// </summary>
        private bool _guiMasterModule_GUIClosed(object sender, bool isSaveRequested)
        {
            try
            {
                // A running software update download is stopped before any save or shutdown.
                AppHelper.Controller.StopSoftwareUpdateDownload();
                if (isSaveRequested)
                {
                    bool saveCanceled;
                    bool savePerformed;
                    // The savePerformed result is not checked; only a cancel keeps the application
                    // open.
                    AppHelper.Controller.SavePlant(false, false, out saveCanceled, out savePerformed);
                    if (saveCanceled)
                    {
                        return false;
                    }
                }
                AppHelper.Controller.CloseApplication();
            }
            catch (Exception exception)
            {
                CollectException(sender, exception);
            }
            return true;
        }

        private void _guiMasterModule_CSVExportRequested(object sender, object param)
        {
            AppHelper.Controller.ExportCsv();
        }

        private bool _guiMasterModule_GUILanguageChanged(object sender, string languageCode)
        {
            return AppHelper.Controller.ChangeLanguage(sender, languageCode);
        }

        private void _guiMasterModule_UpdateFirmwareRequested(object sender, object param)
        {
            AppHelper.Controller.UpdateFirmware();
        }

        private void _guiMasterModule_SaveProjectRequested(object sender, object param)
        {
            // param must be a boxed bool; it becomes the second argument of SaveProject.
            AppHelper.Controller.SaveProject(false, (bool)param);
        }

        private void _guiMasterModule_OpenProjectRequested(object sender, object param)
        {
            AppHelper.Controller.OpenProject();
        }

        private void _guiMasterModule_NewProjectRequested(object sender, object param)
        {
            AppHelper.Controller.NewProject();
        }

        private void _guiMasterModule_ImportRequested(object sender, object param)
        {
        }

        private void _guiMasterModule_DownloadRequested(object sender, object param)
        {
            // Forwards the download command to the controller with no arguments.
            AppHelper.Controller.DownloadConfiguration();
        }

        private void _guiMasterModule_UploadRequested(object sender, object param)
        {
            AppHelper.Controller.UploadConfiguration();
        }

        /// <summary>
        /// Acts only when AppContext equals "powercontrolstation" ignoring case, and only when the
        /// catalogue file exists in the maps subfolder of the data folder; otherwise the command
        /// does nothing.
        /// </summary>
        private void _guiMasterModule_ChangeDeviceRequested(object sender, object param)
        {
            if (AppAttributes.AppContext.ToLower().Equals("powercontrolstation"))
            {   
                string path = Path.Combine(AppFolderManager.AppDataFolder, "maps");
                string catalogPath = Path.Combine(path, "DeviceDescription.xml");
                if (File.Exists(catalogPath))
                {
                    DeviceCatalogue catalogueSelection = new DeviceCatalogue();
                    // Login is nullable; 0 stands for the current user when none is set, and it is
                    // compared with the selection's NewUser below.
                    int oldUser = 0;
                    if (AppAttributes.Login != null)
                        oldUser = AppAttributes.Login.Value;
                    // When Init fails the dialog is not shown, and the cleanup at the end of the
                    // method releases the catalogue.
                    if (catalogueSelection.Init(catalogPath, oldUser))
                    {
                        ThemeHelper.ApplyTheme(catalogueSelection);
                        catalogueSelection.ShowDialog();                       
                        

                        // DialogResult is a nullable bool, so only an explicit true applies the
                        // selection; a false or unset result changes nothing.
                        if (catalogueSelection.DialogResult == true)
                        {
                            // SDC and back office are disposed before the new selection is
                            // applied, so they are rebuilt for the new device.
                            _guiMasterModule.DisposeSdcModule();
                            _guiMasterModule.DisposeBackOffice();

                            // A login change is applied first and the protocol information on the
                            // device attributes is refreshed before the hardware ids are stored.
                            if (catalogueSelection.NewUser != oldUser)
                            {
                                AppAttributes.Login = catalogueSelection.NewUser;
                                AppHelper.Controller.PcsChangeLogin();
                                AppAttributes.UpdateProtocolInformationsOnDeviceAttributes();

                            }
                            AppAttributes.ID_HWs = catalogueSelection.ID_HWs;

                            // The two firmware flags are always set in opposite ways: Upgrade
                            // gives FirmwareUpdEnabled true and ForceDisabledUpdFRW 0, otherwise
                            // false and 1.
                            if (catalogueSelection.Upgrade)
                            {
                                AppAttributes.FirmwareUpdEnabled = true;
                                AppAttributes.ForceDisabledUpdFRW = 0;
                            }
                            else
                            {
                                AppAttributes.FirmwareUpdEnabled = false;
                                AppAttributes.ForceDisabledUpdFRW = 1;
                            }

                            if (catalogueSelection.Monitoring)
                            { 
                                AppAttributes.MonitoringEnabled = true;

                                //Eng.Note: dispose catalogueSelection window to allow using serial port

                                catalogueSelection.CleanUp();
                                // Clearing the reference after CleanUp stops the final check from
                                // cleaning the catalogue up a second time.
                                catalogueSelection = null;

                                // PcsChangeDevice runs only after the catalogue is cleaned up, as
                                // the note above requires.
                                AppController.enPcsChangeDevice retVal = AppHelper.Controller.PcsChangeDevice();

                                // A user cancel turns monitoring back off, re-enables firmware
                                // updates and disposes SDC and back office again. Any other result
                                // reapplies the current language.
                                if (retVal == AppController.enPcsChangeDevice.UserActionCancel)
                                {
                                    AppAttributes.MonitoringEnabled = false;
                                    AppHelper.Controller.PcsEnabledUpdFrw();
                                    _guiMasterModule.DisposeSdcModule();
                                    _guiMasterModule.DisposeBackOffice();
                                }
                                else
                                {
                                    AppHelper.Controller.ChangeLanguage(null, AppAttributes.Language);
                                }
                            }
                            else
                            {
                                // Without monitoring, the catalogue is released the same way
                                // before the controller re-enables firmware updates.
                                AppAttributes.MonitoringEnabled = false;

                                //Eng.Note: dispose catalogueSelection window to allow using serial port

                                catalogueSelection.CleanUp();
                                catalogueSelection = null;

                                AppHelper.Controller.PcsEnabledUpdFrw();
                                _guiMasterModule.DisposeSdcModule();
                                _guiMasterModule.DisposeBackOffice();
                            }
                        }
                    }
                    
                    // Covers the paths where the catalogue is still held, namely a failed Init or
                    // a dialog that was not accepted.
                    if (catalogueSelection != null)
                    {
                        catalogueSelection.CleanUp();
                        catalogueSelection = null;
                    }
                }
            }

        }

        private void _guiMasterModule_StopMonitoringRequested(object sender, object param)
        {
            // Passes true to StopMonitoring when the GUI asks for it; the begin-monitoring handler
            // passes true as well.
            AppHelper.Controller.StopMonitoring(true);
        }

        private void _guiMasterModule_BeginMonitoringRequested(object sender, object param)
        {
            AppHelper.Controller.StartMonitoring(true);
        }

        private void _guiMasterModule_PrintToFileRequested(object sender, object param)
        {
            AppHelper.Controller.PrintParametersToFile();
        }

        private void _guiMasterModule_NodesVisibilitySelectionRequested(object sender, object param)
        {
            AppHelper.Controller.NodesVisibilitySelection();
        }

        private void _guiMasterModule_TestSelectionAndRunSelected(object sender, object param)
        {
            AppHelper.Controller.ExecuteTests();
        }

        private void _guiMasterModule_ActivateLoggingRequested(object sender, object param)
        {
           // param must be a boxed bool saying whether logging is turned on or off.
           AppHelper.Controller.ActivateLogging((bool)param);
        }

        private void _guiMasterModule_DeviceInfoRequested(object sender, object param)
        {
            AppHelper.Controller.RequestDeviceInfo();
        }

        private void _guiMasterModule_ErrorCollected(object sender, Exception exception)
        {
            AppHelper.Controller.CollectException(sender, exception);
        }

        private void _guiMasterModule_NewPlantRequested(object sender, object param)
        {
            AppHelper.Controller.NewPlant();
        }

        private void _guiMasterModule_OpenPlantRequested(object sender, object param)
        {
            AppHelper.Controller.OpenPlant();
        }

        private void _guiMasterModule_AbortRequested(object sender, object param)
        {
            _vc3CoreHelper.Execute("abort", new List<string>(), null);
        }

        private void _guiMasterModule_SavePlantRequested(object sender, object param)
        {
            // param must be a boxed bool choosing Save As. The cancel and performed results are
            // not used here, unlike in GUIClosed.
            bool saveAsRequired = (bool)param;
            bool saveCanceled;
            bool savePerformed;
            AppHelper.Controller.SavePlant(false, saveAsRequired, out saveCanceled, out savePerformed);
        }

        private void _guiMasterModule_ConfigureDeviceRequested(object sender, object param)
        {
            AppHelper.Controller.DoConfigureDevice();
        }

        private void _guiMasterModule_ImportDeviceRequested(object sender, object param)
        {
            AppHelper.Controller.ImportDevice();
        }

        private void _guiMasterModule_PasteRequested(object sender, object param)
        {
            // Pastes the guids held by the director clipboard, which CopyRequested fills through
            // the controller.
            AppHelper.Controller.PasteDevices(DirectorClipboard.GetInstance().GetCopyAndPasteGuids());
        }

        private void _guiMasterModule_CopyRequested(object sender, object param)
        {
            AppHelper.Controller.CopyDevices();
        }

        private void _guiMasterModule_RemoveDeviceRequested(object sender, object param)
        {
            AppHelper.Controller.RemoveSelectedDevices();
        }

        private void _guiMasterModule_ExportDeviceRequested(object sender, object param)
        {
            ExportDevice(param);
        }

        /// <summary>
        /// Reads optional flags from a List of bool: index 0 is showDialog and index 1 is
        /// recoverDisabled, and each missing one stays true. For example, a list holding only false
        /// gives showDialog false and recoverDisabled true. A null or non-list param uses both
        /// defaults.
        /// </summary>
        private static void ExportDevice(object param)
        {
            bool showDialog = true;
            bool recoverDisabled = true;
            if (param != null && param is List<bool>)
            {
                List<bool> parms = param as List<bool>;
                if (parms.Count > 0)
                {
                    showDialog = parms[0];
                }
                if (parms.Count > 1)
                {
                    recoverDisabled = parms[1];
                }
            }
            AppHelper.Controller.ExportDevice(showDialog, recoverDisabled);
        }

        #endregion

        #region SVM EVENT

        /// <summary>
        /// Forwards the SVM's validation result group to the controller.
        /// </summary>
        private void _svmModule_ValidationResultReady(ProjectValidityGroup validityStatus)
        {
            AppHelper.Controller.ValidationPerformed(validityStatus);
        }

        /// <summary>
        /// SVM errors go to the controller, not to this class's CollectException, so they do not
        /// close the application here.
        /// </summary>
        private void _svmModule_ErrorCollected(object sender, Exception exception)
        {
            AppHelper.Controller.CollectException(sender, exception);
        }

        #endregion

        #region DIRECTOR EVENT

        /// <summary>
        /// Dispose the modules
        /// </summary>
        internal void Dispose()
        {
            //ENG: Dispose SDC if still hasn't been disposed.
            _guiMasterModule.DisposeSdcModule();
            // The GUI master is not null-checked in these two calls, so Dispose expects
            // construction to have built it.
            _guiMasterModule.DisposeBackOffice();

            //TLN: Dispose other modules
            DisposeSvmModule();
            // The searcher is disposed through the GUI master, so this has to run before
            // DisposeGuiMasterModule clears that field.
            DisposeSearcher();
            DisposeGuiMasterModule();
            DisposeVC3CoreHelper();
            // Handlers are removed before the helper is released and disposed, and the field is
            // cleared so that a second Dispose skips this block.
            if (_multiProjectDataFlow != null)
            {
                UnssignDataFlowEvents();
                PlantDataFlowHelper.ReleaseInstance();
                _multiProjectDataFlow.Dispose();
                _multiProjectDataFlow = null;
            }
            // Releases the catalogue device singleton and the multi-configurator protocol
            // singleton last, after all modules are gone.
            DevicesFromCatalogue.ReleaseInstance();
            DisposeProtocolHelperMultiConfigurator();
        }

        private void DisposeSearcher()
        {
            if (_guiMasterModule != null)
            {
                // The searcher is disposed by its component key; nothing happens when the GUI
                // master is already gone.
                _guiMasterModule.DisposeComponent("upnpSearcher");
            }
        }

        private void DisposeProtocolHelperMultiConfigurator()
        {
            ProtocolHelperMultiConfigurator.ReleaseInstance();
        }

        /// <summary>
        /// Dispose the GuiMasterModule.
        /// </summary>
        private void DisposeGuiMasterModule()
        {
            // Safe to call repeatedly: it returns immediately once the field is null.
            if (_guiMasterModule == null)
            {
                return;
            }
            // Handlers are detached before Dispose so the disposed module keeps no reference to
            // this instance.
            UnassignGuiMasterEvents();
            _guiMasterModule.Dispose();
            _guiMasterModule = null;
        }

        /// <summary>
        /// Dispose the SvmModule.
        /// </summary>
        private void DisposeSvmModule()
        {
            // Same pattern as the GUI master: null-safe, unwire, dispose, clear.
            if (_svmModule == null)
            {
                return;
            } 
            UnassignSvmEvents();
            _svmModule.Dispose();
            _svmModule = null;
        }

        /// <summary>
        /// Manage all events
        /// </summary>
        private void ManageEvent()
        {
            // Both Assign methods skip a null module, so an SVM that was not built is simply left
            // without handlers.
            AssignSvmEvents();
            AssignGuiMasterEvents();
        }

        private void AssignProtocolEvents()
        {
          
        }

        private void UnassignProtocolEvents()
        {
           
        }

        private bool AskManageLocalizer()
        {
            // Reads LocalizerPresent from the current device attribute, the same value
            // GetManageLocalization returns.
            return (_multiProjectDataFlow.CurrentDeviceAttribute.LocalizerPresent);
        }

        private ObjectModel GetDeviceObjectModel()
        {
            // GetDeviceLang is called first and its result is not kept; the model is then looked
            // up from the device's Ethernet-open device code.
            _multiProjectDataFlow.GetDeviceLang();
            
            ObjectModel objectModel = ObjectModel.FromValue(_multiProjectDataFlow.CurrentDeviceAttribute.ProtocolInformations.DeviceCodeEthOpen);
            // When no ObjectModel matches the code, a localized BTException is thrown instead of
            // returning null.
            if (objectModel == null)
            {
                throw new BTException(Localize.GetString("err.noModelObject"));
            }
            return objectModel;
        }
        
        private string GetCurrentDeviceLangCode()
        {
            return (_multiProjectDataFlow.GetDeviceLang());
        }

        /// <summary>
        /// A mono-language device uses its default package for the language. Otherwise the first
        /// package listed for the language is used. For example, packages with ids 7 and 9 give 7,
        /// and no package gives null.
        /// </summary>
        private int? GetCurrentDeviceDefaultLangPackCode(string langCode)
        {
            
           if (LocalizerDbManager.GetInstance().AskIsDeviceMonoLang(_multiProjectDataFlow.CurrentDeviceAttribute))
           {
                CatalogueBTPackage package = LocalizerDbManager.GetInstance().GetMonoLanguageDefaultPackage(_multiProjectDataFlow.CurrentDeviceAttribute, langCode);
                if (package == null)
                    return null;
                return package.IdPackage;
              
           }
           else
           {
               List<CatalogueBTPackage> packages = LocalizerDbManager.GetInstance().GetPackagesByLanguage(_multiProjectDataFlow.CurrentDeviceAttribute, langCode);
                if (packages == null || packages.Count <= 0)
                    return null;
                return packages[0].IdPackage;
            }
        }

        private bool IsCurrentDeviceSetted()
        {
            // True when the data-flow helper has a current device attribute.
            return _multiProjectDataFlow.CurrentDeviceAttribute != null;
        }

        /// <summary>
        /// Applies a language package to the current device. It stores the package's regex, name,
        /// id, version parts and language count in AppAttributes, replaces the exchange folder
        /// contents with the package files, and then sets the linguistic group. Failures are shown
        /// but do not close the application.
        /// </summary>
        private void ChangeLocalization(int langPackId)
        {
            try
            {
                // Devices without a localizer return without any change or message.
                if (!GetManageLocalization())
                    return;

                // A negative id means the device has no language package, and it is reported as a
                // localized error.
                if (langPackId < 0)
                {
                    throw new BTException(Localize.GetString("err.noLangPackForDevice"));
                }
                
                // The package's Unicode ranges become a single regular expression, stored as the
                // only entry of LocalizatorRegExps.
                CatalogueBTUnicodeSet unicodeSet = LocalizerDbManager.GetInstance().GetUnicodeSetByPackageId(langPackId);

                // Regexps
                AppAttributes.LocalizatorRegExps = new List<string>() { LocalizerDbManager.ConvertUniRangesToRegExpr(unicodeSet.UnicodeRanges)} ;

                // Linguistic group
                CatalogueBTPackage package = LocalizerDbManager.GetInstance().GetPackage(langPackId);
                AppAttributes.LanguageGroup = package.Name ;


                // Packageid
                AppAttributes.LanguagePackageId = package.IdPackage.ToString();

                // LangGroupVV
                AppAttributes.LangGroupVV = package.Version.ToString();

                // LangGroupRR
                AppAttributes.LangGroupRR = package.Release.ToString();

                // LangGroupBB
                AppAttributes.LangGroupBB = package.Build.ToString();

                // LanguageNum
                
                List<LocalizerDatabaseManager.LanguageProperties> languages = LocalizerDbManager.GetInstance().GetPossibleLangsByPackage(langPackId);
                // Stored as text; for example, a package with 3 possible languages gives "3".
                AppAttributes.LanguageNum = languages.Count.ToString();

                DeviceAttributes devAttr = _multiProjectDataFlow.CurrentDeviceAttribute;
                CatalogueBTFirmware latesFw = LocalizerDbManager.GetInstance().GetLatestFirmware(devAttr);
                int firmwareId = latesFw.IdFirmware;

              // The exchange folder is cleared before this package's files are saved into it.
              _multiProjectDataFlow.RemoveFilesFromExchangeFolder();

                 List<CatalogueBTFile> files = LocalizerDbManager.GetInstance().GetFilesByIdPackage(langPackId);
                 foreach (CatalogueBTFile file in files)
                 {
                     // Each file's source path is built from the device item id, its V and R
                     // values and the package id, together with the file name.
                     _multiProjectDataFlow.SaveExtraToExchangeFolder(
                         LocalizerDbManager.GetExtraFilesPathByPackId(devAttr.IdItem,
                                                                      devAttr.V, 
                                                                      devAttr.R, 
                                                                      langPackId.ToString()
                                                                     ),file.FileName);
                 }

                 _multiProjectDataFlow.SetLinguisticGroup();

            }
            catch (Exception err)
            {
                LogHelper.LogException(err, "[ModuleCreator][_sdcModule_ChangeLocalization]");
                // Passing false shows the error without closing the application.
                CollectException(this, err, false);
            }
        }

        private bool GetManageLocalization()
        {
            // Reads LocalizerPresent from the current device attribute, which ChangeLocalization
            // uses to decide whether to act.
            return _multiProjectDataFlow.CurrentDeviceAttribute.LocalizerPresent;
        }

        private int GetLangPackId(int gl)
        {
            // Maps a linguistic group number to a package id for the current device.
            return LocalizerDbManager.GetInstance().GetLanguagePackageIdByGl(_multiProjectDataFlow.CurrentDeviceAttribute, gl);
        }

        /// <summary>
        /// Called from ManageEvent; the two SVM events go to the controller through the handlers
        /// above.
        /// </summary>
        private void AssignSvmEvents()
        {
            if (_svmModule == null)
            {
                return;
            } 
            _svmModule.ErrorCollected += new ErrorCollectedEventHandler(_svmModule_ErrorCollected);
            _svmModule.ValidationResultReady += new ValidationCompletedEventHandler(_svmModule_ValidationResultReady);
        }

        /// <summary>
        /// Mirrors AssignSvmEvents; DisposeSvmModule calls it before disposing the module.
        /// </summary>
        private void UnassignSvmEvents()
        {
            if (_svmModule == null)
            {
                return;
            }
            _svmModule.ErrorCollected -= new ErrorCollectedEventHandler(_svmModule_ErrorCollected);
            _svmModule.ValidationResultReady -= new ValidationCompletedEventHandler(_svmModule_ValidationResultReady);
        }

        /// <summary>
        /// Handlers are removed before the helper instance is released, so no VC3 notification
        /// reaches this class afterwards.
        /// </summary>
        private void DisposeVC3CoreHelper()
        {
            if (_vc3CoreHelper == null)
            {
                return;
            }
            UnassignVC3CoreHelperEvents();
            _vc3CoreHelper.ReleaseInstance();
            _vc3CoreHelper = null;
        }

        /// <summary>
        /// Each GUI master event is mapped to one handler here. This does not unassign first;
        /// CreateGuiMasterModule builds a new GUI master, which has no earlier subscriptions.
        /// </summary>
        private void AssignGuiMasterEvents()
        {
            if (_guiMasterModule != null)
            {
                _guiMasterModule.GUIClosed += new calravia.GUIMaster.GUIClosedEventHandler(_guiMasterModule_GUIClosed);
                _guiMasterModule.ErrorCollected += new ErrorCollectedEventHandler(_guiMasterModule_ErrorCollected);
                _guiMasterModule.GUILanguageChanged += new calravia.GUIMaster.GUILanguageChangedEventHandler(_guiMasterModule_GUILanguageChanged);
                _guiMasterModule.AppInfoRequested += new GUICommandEventHandler(_guiMasterModule_AppInfoRequested);
                _guiMasterModule.DeviceInfoRequested += new GUICommandEventHandler(_guiMasterModule_DeviceInfoRequested);
                _guiMasterModule.DownloadRequested += new GUICommandEventHandler(_guiMasterModule_DownloadRequested);
                _guiMasterModule.ImportRequested += new GUICommandEventHandler(_guiMasterModule_ImportRequested);
                _guiMasterModule.NewProjectRequested += new GUICommandEventHandler(_guiMasterModule_NewProjectRequested);
                _guiMasterModule.OpenProjectRequested += new GUICommandEventHandler(_guiMasterModule_OpenProjectRequested);
                _guiMasterModule.SaveProjectRequested += new GUICommandEventHandler(_guiMasterModule_SaveProjectRequested);
                _guiMasterModule.UpdateFirmwareRequested += new GUICommandEventHandler(_guiMasterModule_UpdateFirmwareRequested);
                _guiMasterModule.UploadRequested += new GUICommandEventHandler(_guiMasterModule_UploadRequested);
                _guiMasterModule.CSVExportRequested += new GUICommandEventHandler(_guiMasterModule_CSVExportRequested);
                _guiMasterModule.NewPlantRequested += new GUICommandEventHandler(_guiMasterModule_NewPlantRequested);
                _guiMasterModule.OpenPlantRequested += new GUICommandEventHandler(_guiMasterModule_OpenPlantRequested);
                _guiMasterModule.SavePlantRequested += new GUICommandEventHandler(_guiMasterModule_SavePlantRequested);
                _guiMasterModule.ConfigureDeviceRequested += new GUICommandEventHandler(_guiMasterModule_ConfigureDeviceRequested);
                _guiMasterModule.RemoveDeviceRequested += new GUICommandEventHandler(_guiMasterModule_RemoveDeviceRequested);
                _guiMasterModule.ExportDeviceRequested += new GUICommandEventHandler(_guiMasterModule_ExportDeviceRequested);
                _guiMasterModule.ImportDeviceRequested += new GUICommandEventHandler(_guiMasterModule_ImportDeviceRequested);
                _guiMasterModule.CopyRequested += new GUICommandEventHandler(_guiMasterModule_CopyRequested);
                _guiMasterModule.PasteRequested += new GUICommandEventHandler(_guiMasterModule_PasteRequested);
                _guiMasterModule.CheckDevicesRequested +=new CheckDevicesEventHandler(_guiMasterModule_CheckDevicesRequested);
                _guiMasterModule.AddDevicesRequested +=new GUICommandEventHandler(_guiMasterModule_AddDevicesRequested);
                _guiMasterModule.ShowBackOfficeRequested += new GUICommandEventHandler(_guiMasterModule_ShowBackOfficeRequested);
                _guiMasterModule.HideBackOfficeRequested += new GUICommandEventHandler(_guiMasterModule_HideBackOfficeRequested);
                _guiMasterModule.CheckUpdatesRequested += new GUICommandEventHandler(_guiMasterModule_CheckUpdatesRequested);
                _guiMasterModule.MhzImportRequested += new GUICommandEventHandler(_guiMasterModule_MhzImportRequested);
                _guiMasterModule.MhzExportRequested += new GUICommandEventHandler(_guiMasterModule_MhzExportRequested);
                _guiMasterModule.GMCEventRaised += new GMCEventHandler(_guiMasterModule_GMCEventRaised);
                _guiMasterModule.GMCErrorEventRaised += new GMCErrorEventHandler(_guiMasterModule_GMCErrorEventRaised);
                _guiMasterModule.GMCTimeConsumingTaskEndedEventRaised += new GMCTimeConsumingTaskEndedEventHandler(_guiMasterModule_GMCTimeConsumingTaskEndedEventRaised);
                _guiMasterModule.GMCTimeConsumingTaskProgressReportedEventRaised += new GMCTimeConsumingTaskProgressReportedEventHandler(_guiMasterModule_GMCTimeConsumingTaskProgressReportedEventRaised);
                _guiMasterModule.GMCTimeConsumingTaskStartedEventRaised += new GMCTimeConsumingTaskStartedEventHandler(_guiMasterModule_GMCTimeConsumingTaskStartedEventRaised);
                _guiMasterModule.ChangeDeviceRequested += new GUICommandEventHandler(_guiMasterModule_ChangeDeviceRequested);
                _guiMasterModule.BeginMonitoringRequested += new GUICommandEventHandler(_guiMasterModule_BeginMonitoringRequested);
                _guiMasterModule.StopMonitoringRequested += new GUICommandEventHandler(_guiMasterModule_StopMonitoringRequested);
                _guiMasterModule.ActivateLoggingRequested += new GUICommandEventHandler(_guiMasterModule_ActivateLoggingRequested);
                _guiMasterModule.TestSelectionAndRunSelected += new GUICommandEventHandler(_guiMasterModule_TestSelectionAndRunSelected);
                _guiMasterModule.PrintToFileRequested +=new GUICommandEventHandler(_guiMasterModule_PrintToFileRequested);
                _guiMasterModule.NodesVisibilitySelectionRequested += new GUICommandEventHandler(_guiMasterModule_NodesVisibilitySelectionRequested);
                _guiMasterModule.AbortRequested += new GUICommandEventHandler(_guiMasterModule_AbortRequested);
                _guiMasterModule.ShowSupportedVersionsRequested += new GUICommandEventHandler(_guiMasterModule_ShowSupportedVersionsRequested);
                _guiMasterModule.VC3CoreExecuteRequired += new VC3CoreExecuteRequiredEventHandler(_guiMasterModule_VC3CoreExecuteRequired);
            }
        }

        /// <summary>
        /// Must list the same events and handlers as AssignGuiMasterEvents; a handler added there
        /// and not removed here keeps this instance attached to a disposed module.
        /// </summary>
        private void UnassignGuiMasterEvents()
        {
            if (_guiMasterModule != null)
            {
                _guiMasterModule.GUIClosed -= new calravia.GUIMaster.GUIClosedEventHandler(_guiMasterModule_GUIClosed);
                _guiMasterModule.ErrorCollected -= new ErrorCollectedEventHandler(_guiMasterModule_ErrorCollected);
                _guiMasterModule.GUILanguageChanged -= new calravia.GUIMaster.GUILanguageChangedEventHandler(_guiMasterModule_GUILanguageChanged);
                _guiMasterModule.AppInfoRequested -= new GUICommandEventHandler(_guiMasterModule_AppInfoRequested);
                _guiMasterModule.DeviceInfoRequested -= new GUICommandEventHandler(_guiMasterModule_DeviceInfoRequested);
                _guiMasterModule.DownloadRequested -= new GUICommandEventHandler(_guiMasterModule_DownloadRequested);
                _guiMasterModule.ImportRequested -= new GUICommandEventHandler(_guiMasterModule_ImportRequested);
                _guiMasterModule.NewProjectRequested -= new GUICommandEventHandler(_guiMasterModule_NewProjectRequested);
                _guiMasterModule.OpenProjectRequested -= new GUICommandEventHandler(_guiMasterModule_OpenProjectRequested);
                _guiMasterModule.SaveProjectRequested -= new GUICommandEventHandler(_guiMasterModule_SaveProjectRequested);
                _guiMasterModule.UpdateFirmwareRequested -= new GUICommandEventHandler(_guiMasterModule_UpdateFirmwareRequested);
                _guiMasterModule.UploadRequested -= new GUICommandEventHandler(_guiMasterModule_UploadRequested);
                _guiMasterModule.CSVExportRequested -= new GUICommandEventHandler(_guiMasterModule_CSVExportRequested);
                _guiMasterModule.NewPlantRequested -= new GUICommandEventHandler(_guiMasterModule_NewPlantRequested);
                _guiMasterModule.OpenPlantRequested -= new GUICommandEventHandler(_guiMasterModule_OpenPlantRequested);
                _guiMasterModule.SavePlantRequested -= new GUICommandEventHandler(_guiMasterModule_SavePlantRequested);
                _guiMasterModule.ConfigureDeviceRequested -= new GUICommandEventHandler(_guiMasterModule_ConfigureDeviceRequested);
                _guiMasterModule.RemoveDeviceRequested -= new GUICommandEventHandler(_guiMasterModule_RemoveDeviceRequested);
                _guiMasterModule.ExportDeviceRequested -= new GUICommandEventHandler(_guiMasterModule_ExportDeviceRequested);
                _guiMasterModule.ImportDeviceRequested -= new GUICommandEventHandler(_guiMasterModule_ImportDeviceRequested);
                _guiMasterModule.CopyRequested -= new GUICommandEventHandler(_guiMasterModule_CopyRequested);
                _guiMasterModule.PasteRequested -= new GUICommandEventHandler(_guiMasterModule_PasteRequested);
                _guiMasterModule.CheckDevicesRequested -= new CheckDevicesEventHandler(_guiMasterModule_CheckDevicesRequested);
                _guiMasterModule.AddDevicesRequested -= new GUICommandEventHandler(_guiMasterModule_AddDevicesRequested);
                _guiMasterModule.ShowBackOfficeRequested -= new GUICommandEventHandler(_guiMasterModule_ShowBackOfficeRequested);
                _guiMasterModule.HideBackOfficeRequested -= new GUICommandEventHandler(_guiMasterModule_HideBackOfficeRequested);
                _guiMasterModule.CheckUpdatesRequested -= new GUICommandEventHandler(_guiMasterModule_CheckUpdatesRequested);
                _guiMasterModule.MhzImportRequested -= new GUICommandEventHandler(_guiMasterModule_MhzImportRequested);
                _guiMasterModule.MhzExportRequested -= new GUICommandEventHandler(_guiMasterModule_MhzExportRequested);
                _guiMasterModule.GMCEventRaised -= new GMCEventHandler(_guiMasterModule_GMCEventRaised);
                _guiMasterModule.GMCErrorEventRaised -= new GMCErrorEventHandler(_guiMasterModule_GMCErrorEventRaised);
                _guiMasterModule.GMCTimeConsumingTaskEndedEventRaised -= new GMCTimeConsumingTaskEndedEventHandler(_guiMasterModule_GMCTimeConsumingTaskEndedEventRaised);
                _guiMasterModule.GMCTimeConsumingTaskProgressReportedEventRaised -= new GMCTimeConsumingTaskProgressReportedEventHandler(_guiMasterModule_GMCTimeConsumingTaskProgressReportedEventRaised);
                _guiMasterModule.GMCTimeConsumingTaskStartedEventRaised -= new GMCTimeConsumingTaskStartedEventHandler(_guiMasterModule_GMCTimeConsumingTaskStartedEventRaised);
                _guiMasterModule.ChangeDeviceRequested -= new GUICommandEventHandler(_guiMasterModule_ChangeDeviceRequested);
                _guiMasterModule.BeginMonitoringRequested -= new GUICommandEventHandler(_guiMasterModule_BeginMonitoringRequested);
                _guiMasterModule.StopMonitoringRequested -= new GUICommandEventHandler(_guiMasterModule_StopMonitoringRequested);
                _guiMasterModule.ActivateLoggingRequested -= new GUICommandEventHandler(_guiMasterModule_ActivateLoggingRequested);
                _guiMasterModule.TestSelectionAndRunSelected -= new GUICommandEventHandler(_guiMasterModule_TestSelectionAndRunSelected);
                _guiMasterModule.PrintToFileRequested -= new GUICommandEventHandler(_guiMasterModule_PrintToFileRequested);
                _guiMasterModule.NodesVisibilitySelectionRequested -= new GUICommandEventHandler(_guiMasterModule_NodesVisibilitySelectionRequested);
                _guiMasterModule.AbortRequested -= new GUICommandEventHandler(_guiMasterModule_AbortRequested);
                _guiMasterModule.ShowSupportedVersionsRequested -= new GUICommandEventHandler(_guiMasterModule_ShowSupportedVersionsRequested);
                _guiMasterModule.VC3CoreExecuteRequired -= new VC3CoreExecuteRequiredEventHandler(_guiMasterModule_VC3CoreExecuteRequired);
            }
        }

        /// <summary>
        /// Unsubscribes first, so a repeated call leaves each VC3 handler attached only once.
        /// </summary>
        private void AssignVC3CoreHelperEvents()
        {
            if (_vc3CoreHelper == null)
            {
                return;
            }
            UnassignVC3CoreHelperEvents();
            _vc3CoreHelper.EventNotified += new VC3EventHandler(_vc3CoreHelper_EventNotified);
            _vc3CoreHelper.ExecuteStarted += new VC3ExecuteStartedEventHandler(_vc3CoreHelper_ExecuteStarted);
            _vc3CoreHelper.ConnectionStateChanged += new VC3ConnectionStateChangedEventHandler(_vc3CoreHelper_ConnectionStateChanged);
            _vc3CoreHelper.ProgressEventNotified += new VC3ProgressEventHandler(_vc3CoreHelper_ProgressEventNotified);
            _vc3CoreHelper.ForceSaveRequested += new VC3ForceSaveRequestedEventHandler(_vc3CoreHelper_ForceSaveRequested);
        }

        /// <summary>
        /// Mirrors AssignVC3CoreHelperEvents and returns early when no helper exists.
        /// </summary>
        private void UnassignVC3CoreHelperEvents()
        {
            if (_vc3CoreHelper == null)
            {
                return;
            }
            _vc3CoreHelper.EventNotified -= new VC3EventHandler(_vc3CoreHelper_EventNotified);
            _vc3CoreHelper.ExecuteStarted -= new VC3ExecuteStartedEventHandler(_vc3CoreHelper_ExecuteStarted);
            _vc3CoreHelper.ConnectionStateChanged -= new VC3ConnectionStateChangedEventHandler(_vc3CoreHelper_ConnectionStateChanged);
            _vc3CoreHelper.ProgressEventNotified -= new VC3ProgressEventHandler(_vc3CoreHelper_ProgressEventNotified);
            _vc3CoreHelper.ForceSaveRequested -= new VC3ForceSaveRequestedEventHandler(_vc3CoreHelper_ForceSaveRequested);
        }

        /// <summary>
        /// The two-argument form always closes the application after the message.
        /// </summary>
        private void CollectException(object sender, Exception exception)
        {
            CollectException(sender, exception, true);
        }

        /// <summary>
        /// A null sender throws ArgumentNullException before anything is shown. If the localized
        /// caption cannot be read, for example before the resource managers exist, the fixed text
        /// "Error" is used. The message text comes from ErrorManager, and the application is closed
        /// only when exitApplication is true.
        /// </summary>
        private void CollectException(object sender, Exception exception, bool exitApplication)
        {
            if (sender == null)
            {
                throw new ArgumentNullException("sender");
            }

            string caption;
            try
            {
                caption = Localize.GetString("err.error");
            }
            catch
            {
                caption = "Error";
            }
            System.Windows.MessageBox.Show(ErrorManager.GetErrorMessage(exception, Localize.ApplicationResourceManager), caption, MessageBoxButton.OK, MessageBoxImage.Error);
            if (exitApplication)
            {
                AppHelper.Controller.CloseApplication();
            }
        }

        #endregion
    }
}
