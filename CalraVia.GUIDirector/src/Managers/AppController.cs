/*
 * Coordinates the whole configurator through a single instance. It drives the GUI master module,
 * whose components it reaches by string keys such as "sdc", "plantManager", "plantManager3",
 * "validityManager" and "keyOConfig", together with the plant data flow, the SVM validator, the
 * HTTP update checker, the specific-behavior manager and the protocol helper. InitApplication
 * picks a start-up path by application type. Configuring a device sets the current guid and device
 * resource manager, builds the sdc module, pushes the project XML and validates, and edits come
 * back through ProjectModifiedByGuiMasterComponent. Validation results arrive in
 * ValidationPerformed, which passes them on to every view, and most component calls first check
 * IsGMCNull.
 */
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Model;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Reflection;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Localizer.Manager;
using CalraVia.PlantDatabaseManager;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using CalraVia.Core;
using CalraVia.Core.Asynch;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterComponent;
using CalraVia.PlantDatabaseManager;
using calravia.GUIMaster;
using Telerik.Windows.Controls.GridView;
using System.Windows.Input;
using CyneVex;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Utils;
using CalraVia.GUI.CommonComponents.Misc;
using CalraVia.GUI.CommonComponents.ParamSelection;
using CalraVia.GUI.CommonComponents.Tests;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Localizer.Manager;
using CalraVia.ModbusTests;
using CalraVia.PlantDatabaseManager;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.SpecificBehaviorManager;
using CalraVia.UpdateChecker;
using CalraVia.VC3Util;
using TreeNode = System.Windows.Forms.TreeNode;

namespace CalraVia.GUIDirector.Managers
{
    internal class AppController
    {
        /// <summary>
        /// A constant false, so IsProjectViewBinded always reports false.
        /// </summary>
        private const bool _isProjectViewBinded = false;
        private static AppController _instance;
        private readonly calravia.GUIMaster.GUIMasterManager _guiMasterModule;
        private readonly ModuleCreator _moduleCreator;
        private readonly IPlantDataFlowHelper _multiProjectDataFlow;
        private readonly SVM.SVM _svmModule;
        private readonly HttpUpdateChecker _updateChecker;
        /// <summary>
        /// Assigned from AppAttributes.FirstDeviceAttributes only by mono-configurator and
        /// nothing-panel start-up and null otherwise; OpenProject, ImportDevice, PcsChangeDevice
        /// and the protocol operations read it.
        /// </summary>
        private DeviceAttributes _deviceAttributes;
        /// <summary>
        /// True while a plant is being created, opened, imported or exported;
        /// SetModifiedPlantStatus ignores calls during that time, so loading does not mark the
        /// plant as modified.
        /// </summary>
        private bool _isCreatingPlant;
        /// <summary>
        /// Starts empty and is replaced as a whole by ValidationPerformed; the per-device checks in
        /// DownloadConfiguration and the validity updates read whichever group was stored last.
        /// </summary>
        private ProjectValidityGroup _projectValidityGroup;
        /// <summary>
        /// Reset to false each time an sdc module is created, so InitSdcComponents runs the
        /// component initialisation once per module.
        /// </summary>
        private bool _sdcInited;
        /// <summary>
        /// The last selection passed to ChangePlantMenuItemStates, kept so that the parameterless
        /// overload can replay it, for instance after a VC3 task ends.
        /// </summary>
        private DeviceSelectionModes _currentDeviceSelectionMode;
        /// <summary>
        /// While true, every ChangePlantMenuItemStates overload returns before touching the menu.
        /// </summary>
        private bool _isVC3TaskWorking;
        private List<BTDevice> _currentSelectedDevices = new List<BTDevice>();
        /// <summary>
        /// The first specific behavior found at construction. It can be null, which
        /// PcsChangeDevice, StartMonitoring, StopMonitoring and the notify methods check.
        /// </summary>
        private readonly SpecificBehavior _currentSpecificBehavior;

        private AppController(ModuleCreator moduleCreator, GUIMasterManager guiMasterModule, IPlantDataFlowHelper multiProjectDataFlow, SVM.SVM svmModule)
        {
            // Runs once, through GetInstance. The update checker below reads the friendly name,
            // version, status, stage, server paths and language from AppAttributes, so those
            // settings must be loaded before the first GetInstance call.
            _guiMasterModule = guiMasterModule;
            _multiProjectDataFlow = multiProjectDataFlow;
            _svmModule = svmModule;
            _projectValidityGroup = new ProjectValidityGroup();
            _moduleCreator = moduleCreator;
            _sdcInited = false;

            _updateChecker = new HttpUpdateChecker(_guiMasterModule.GetGuiMasterForm(),
                                                   new CalraVia.UpdateChecker.Model.SoftwareInfo {
                                                       SwFriendlyName = AppAttributes.SoftwareFriendlyName,
                                                       SwVersion =
                                                           AppAttributes.GetApplicationVersion(),
                                                       Status = AppAttributes.SoftwareStatus,
                                                       Stage = AppAttributes.SoftwareStage
                                                   },
                                                   AppAttributes.UpdateServerPath,
                                                   AppAttributes.UpdateCheckXmlFileName,
                                                   AppFolderManager.MyDocumentsFolder,
                                                   AppAttributes.Language,
                                                   LogHelper.GetFolder(),
                                                   LogHelper.GetLogLevel())
                             {
                                 // With NoUIMode false, the checker talks to the user through the
                                 // UserMessage handlers subscribed below.
                                 NoUIMode = false
                             };
            // All handlers are attached before Init, so events raised while the checker
            // initialises already reach this class.
            _updateChecker.CheckUpdateCompleted += _updateChecker_CheckUpdateCompleted;
            _updateChecker.CheckUpdateStarted += _updateChecker_CheckUpdateStarted;
            _updateChecker.DownloadCompleted += _updateChecker_DownloadCompleted;
            _updateChecker.DownloadStarted += _updateChecker_DownloadStarted;
            _updateChecker.DownloadProgressChanged += _updateChecker_DownloadProgressChanged;
            _updateChecker.CheckUpdatesProcessFinished += _updateChecker_CheckUpdatesProcessFinished;
            _updateChecker.UserMessageRequested += _updateChecker_UserMessageRequested;
            _updateChecker.UserMessageWithCheckRequested += _updateChecker_UserMessageWithCheckRequested;
            _updateChecker.UserMessageWithHyperlinkRequested += _updateChecker_UserMessageWithHyperlinkRequested;

            _updateChecker.Init();
            // The behavior manager is created from the node that AppParamsHelper returns. Its
            // event handler is attached before Init, so events raised during Init are already
            // handled here.
            SpecificBehaviorsManager.CreateInstance(AppParamsHelper.GetSpecificBehaviorsNode(), AppFolderManager.AppDataFolder);
            SpecificBehaviorsManager.GetInstance().SpecificBehaviorEvent += _currentSpecificBehavior_SpecificBehaviorEvent;
            SpecificBehaviorsManager.GetInstance().Init();
            // Taken after Init and may be null.
            _currentSpecificBehavior = SpecificBehaviorsManager.GetInstance().GetFirstSpecificBehavior();
            // Static events: protocol events and visible-node changes are routed to this instance
            // for the life of the process.
            ProtocolHelperMultiConfigurator.ProtocolEventRaised += ProtocolHelperMultiConfigurator_ProtocolEventRaised;
            VisibleNodesManager.GetInstance().VisibleNodesModified += VisibleNodesManagerVisibleNodesModified;
        }

        #region General public methods

        public bool IsProjectViewBinded { get { return _isProjectViewBinded; } }

        /// <summary>
        /// The arguments are used only on the first call; later calls return the existing instance
        /// and ignore them.
        /// </summary>
        internal static AppController GetInstance(ModuleCreator moduleCreator, GUIMasterManager guiMasterModule, IPlantDataFlowHelper multiProjectDataFlow, SVM.SVM svmModule)
        {
            return _instance ?? (_instance = new AppController(moduleCreator, guiMasterModule, multiProjectDataFlow, svmModule));
        }

        private void ShowSdc()
        {
            if (_guiMasterModule == null)
                return;
            // Order matters: the current layout is saved before the sdc module replaces the plant
            // panes, and ShowPlantManager loads it again on the way back. The validity manager is
            // then limited to the project owner id for the current device guid.
            AppAttributes.VisualMode = GuiMasterVisualMode.ConfigurationMode;
            _guiMasterModule.SaveLayout();
            _guiMasterModule.SetSdcModule();
            _guiMasterModule.RemoveSearcher();
            _guiMasterModule.RemoveSelector();
            _guiMasterModule.RemovePlantManager();


            // Refreshes the displayed file name and status now that the sdc shows the current
            // device.
            _multiProjectDataFlow.UpdateFileNameAndStatus();

            if (!_guiMasterModule.IsGMCNull("validityManager"))
                _guiMasterModule.CallGMCMethod("validityManager", "SetActiveConfiguration",
                                               new Dictionary<string, object>
                                                   {
                                                       {"ownerIds", new List<int> {ProjectValidityGroup.ProjectOwnerId}},
                                                       {"guid", _multiProjectDataFlow.GetCurrentGuid()}
                                                   });
        }

        internal void AddMostUsedDevicesToDeviceSelector(IList devices)
        {
            _guiMasterModule.AddMostUsedDevicesToDeviceSelector(devices);
        }

        /// <summary>
        /// Like ShowSdc, but the validity manager receives the project configuration and its
        /// validator pane is then removed while the back office is shown.
        /// </summary>
        internal void ShowBackOffice()
        {
            if (_guiMasterModule == null)
                return;
            AppAttributes.VisualMode = GuiMasterVisualMode.BackOffice;
            _guiMasterModule.SaveLayout();
            _guiMasterModule.AddBackOfficeToGraphics();

            _guiMasterModule.RemoveSearcher();
            _guiMasterModule.RemoveSelector();
            _guiMasterModule.RemovePlantManager();

            if (!_guiMasterModule.IsGMCNull("validityManager"))
            {
                _guiMasterModule.CallGMCMethod("validityManager", "SetActiveConfiguration",
                                               new Dictionary<string, object>
                                                   {
                                                       {"ownerIds", new List<int> {ProjectValidityGroup.ProjectOwnerId}},
                                                       {"guid", _multiProjectDataFlow.GetCurrentGuid()}
                                                   });
                _guiMasterModule.RemoveValidator();
            }
        }

        internal void UpdateManuallyProjectView()
        {
            if (!_guiMasterModule.IsGMCNull("projectView"))
                _guiMasterModule.CallGMCMethod("projectView", "updateManually", new Dictionary<string, object>());
        }

        internal void SetModifiedPlantStatus()
        {
            // Only NoDeviceDefPlantDataFlowHelper tracks this status, so other data-flow helpers
            // are left alone; nothing happens while _isCreatingPlant is set.
            if (_isCreatingPlant)
                return;
            if (_multiProjectDataFlow as NoDeviceDefPlantDataFlowHelper != null)
                ((NoDeviceDefPlantDataFlowHelper)_multiProjectDataFlow).SetModifiedPlantStatus();
        }

        internal void StartProgressBarWait(TimeConsumingTaskMode timeConsumingTaskMode, int maxProgressValue)
        {
            // Spinning starts an indeterminate indicator and ignores maxProgressValue; Bar starts
            // a bar that runs up to maxProgressValue; any other mode does nothing.
            switch (timeConsumingTaskMode)
            {
                case TimeConsumingTaskMode.Spinning:
                    _guiMasterModule.StartRotatingBar();
                    break;
                case TimeConsumingTaskMode.Bar:
                    _guiMasterModule.StartProgressBarWait(maxProgressValue);
                    break;
            }
        }

        internal void ShowProgressText(string value, string optionalText)
        {
            _guiMasterModule.ShowProgressText(value, optionalText);
        }

        internal void ReportProgressText(string value, string optionalText, bool showMaxValue)
        {
            _guiMasterModule.ReportProgressText(value, optionalText, showMaxValue);
        }

        internal void HideProgressText()
        {
            _guiMasterModule.HideProgressText();
        }

        internal void StopProgressBarWait()
        {
            // Both indicators are stopped because the caller need not know which one
            // StartProgressBarWait started.
            _guiMasterModule.StopProgressBarWait();
            _guiMasterModule.StopRotatingBar();
        }

        internal void ReportProgressBar(int progressBarValue)
        {
            _guiMasterModule.ReportProgressBar(progressBarValue);
        }

        internal void ShowPlantManager()
        {
            if (_guiMasterModule == null)
                return;
            // Rebuilds the plant view. The form is widened to 900, and the plant manager,
            // searcher, selector and (when present) validator panes are added before the saved
            // layout is loaded. The validity manager then switches to plant-level owners with an
            // empty guid and the names of projects that have errors.
            AppAttributes.VisualMode = GuiMasterVisualMode.PlantManagement;
            _guiMasterModule.GetGuiMasterForm().Width = 900d;
            _guiMasterModule.GetWpfControlGUI("plantManager", out UserControl _);
            _guiMasterModule.AddPlantManager();
            _guiMasterModule.AddSearcher();
            _guiMasterModule.AddSelector();
            if (!_guiMasterModule.IsGMCNull("validityManager"))
            {
                _guiMasterModule.AddValidator();
            }
            _guiMasterModule.LoadLayout();
            _multiProjectDataFlow.UpdateFileNameAndStatus();
            if (!_guiMasterModule.IsGMCNull("validityManager"))
            {

                List<string> prjsNameWithErrors = _multiProjectDataFlow.GetProjectNameWithErrors();
                _guiMasterModule.CallGMCMethod("validityManager", "SetActiveConfiguration",
                                               new Dictionary<string, object>
                                                   {
                                                       {"ownerIds", new List<int> { ProjectValidityGroup.PlantOwnerId, ProjectValidityGroup.MultiProjectOwnerId, -103 }},
                                                       {"guid", Guid.Empty},
                                                       {"projectNameWithErrors", prjsNameWithErrors}
                                                   });

            }
        }

        /// <summary>
        /// Performs some operations to terminate the device configuration session
        /// </summary>
        internal void EndConfigureDevice()
        {
            // The plant manager name is updated while the device's helper is still current.
            // ResetEnvironment then clears the current device, so the two calls cannot be swapped.
            UpdateDeviceProjectNameOnPlantManager();
            ResetEnvironment();
            if (_guiMasterModule != null)
            {
                _guiMasterModule.DisposeSdcModule();
                // Restores the main menu that DoConfigureDevice replaced with the configuration
                // menu.
                _guiMasterModule.SetMenu(AppAttributes.MenuKey);
            }
            ShowPlantManager();
        }

        internal void CloseBackOffice()
        {
            // After disposal, mono configurators return to the sdc and multi configurators to the
            // plant manager; MultiConfiguratorNoDeviceDef returns to neither view.
            _guiMasterModule.DisposeBackOffice();
            if (AppAttributes.ApplicationType == AppType.MonoConfigurator)
                ShowSdc();
            else if (AppAttributes.ApplicationType == AppType.MultiConfigurator)
                ShowPlantManager();
        }

        internal void NotifyVC3CoreEndOperation(int currentDeviceId, bool isAbortOrError)
        {
            if (!_guiMasterModule.IsGMCNull("plantManager3"))
                _guiMasterModule.CallGMCMethod("plantManager3", "notifyVC3CoreEndOperation",
                    new Dictionary<string, object>
                        {
                            {"currentDeviceId", currentDeviceId},
                            {"isAbortOrError", isAbortOrError}
                        });
        }

        internal void AddMessageInProjectValidity(Severity severity, string message)
        {
            // Messages go into the project validity of the current group; severities other than
            // Error, Warning and Info return before the validity manager is refreshed.
            switch (severity)
            {
                case Severity.Error:
                    _projectValidityGroup.GetProjectValidity().AddError(new ValidityItem { ItemValidityDescription = message });
                    break;
                case Severity.Warning:
                    _projectValidityGroup.GetProjectValidity().AddWarning(new ValidityItem { ItemValidityDescription = message });
                    break;
                case Severity.Info:
                    _projectValidityGroup.GetProjectValidity().AddInfo(new ValidityItem { ItemValidityDescription = message });
                    break;
                default:
                    return;
            }
            // Sends the whole group, so the validity manager's log includes the message just
            // added.
            UpdateForLoggingOnValidityManager();
        }

        private void UpdateDeviceProjectNameOnPlantManager()
        {
            string projectName;
            // When the current device's helper has no project name, nothing is sent; the helper
            // itself must be set, since it is dereferenced.
            if (!_multiProjectDataFlow.CurrentDeviceDataFlowHelper.GetProjectName(out projectName))
                return;
            Guid guid = _multiProjectDataFlow.CurrentDeviceDataFlowHelper.GetGuid();
            _guiMasterModule.CallGMCMethod("plantManager", "UpdateDeviceProjectName",
                                           new Dictionary<string, object>
                                               {
                                                   {"guid", guid},
                                                   {"projectName", projectName}
                                               });
        }

        /// <summary>
        /// Sets the VC3 Core task flag to TRUE
        /// </summary>
        internal void SetVC3CoreTaskLockMethod()
        {
            // The flag is set before the GUI checks, so menu-state changes are held back even when
            // there is no GUI master module.
            _isVC3TaskWorking = true;
            if (_guiMasterModule != null)
            {
                _guiMasterModule.LockConnectionManager();
                _guiMasterModule.SetVC3CoreTaskLockMethodOnEveryGMC();
            }
        }

        /// <summary>
        /// Sets the VC3 Core task flag to FALSE
        /// </summary>
        internal void SetVC3CoreTaskUnlockMethod()
        {
            // Clearing the flag does not redraw the menu; ChangePlantMenuItemStates() can reapply
            // the remembered selection.
            _isVC3TaskWorking = false;
            if (_guiMasterModule != null)
            {
                _guiMasterModule.UnlockConnectionManager();
                _guiMasterModule.SetVC3CoreTaskUnlockMethodOnEveryGMC();
            }
        }

        internal void ForceSave(bool showVC3CoreTaskWorking)
        {
            _guiMasterModule.CallGMCMethod("keyOConfig", "ForceSave", new Dictionary<string, object>
                                                                          {
                                                                              {
                                                                                  "showVC3CoreTaskWorking",
                                                                                  showVC3CoreTaskWorking
                                                                              }
                                                                          });
        }

        internal void SetConnectionStateToConnManager(bool isPlantConnected)
        {
            if (_guiMasterModule == null) return;
            if (isPlantConnected)
                _guiMasterModule.SetConnectedStateOnConnManager();
            else
                _guiMasterModule.SetDisconnectedStateConnOnManager();
        }

        internal void UpdateDeviceOnPlantXml(Guid guid)
        {
            // Nothing happens without a data flow, a GUI master or a plant manager component, or
            // when the guid is not in DevicesCollection.
            if (_multiProjectDataFlow == null || _guiMasterModule == null || _guiMasterModule.IsGMCNull("plantManager"))
                return;
            Device device = DevicesCollection.GetInstance().GetDeviceByGuid(guid);
            if (device != null)
                _multiProjectDataFlow.UpdateDeviceWithDataFromProject(device);
        }

        internal void SetProjectWithErrorsOnValidityManager()
        {
            if (_guiMasterModule != null && !_guiMasterModule.IsGMCNull("validityManager"))
                _guiMasterModule.CallGMCMethod("validityManager", "SetProjectNameWithErrors",
                                               new Dictionary<string, object>
                                                   {
                                                       {"prjNameWithErrors", _multiProjectDataFlow.GetProjectNameWithErrors()}
                                                   });
        }

        /// <summary>
        /// Changes the project name
        /// </summary>
        /// <param name="guid">The device identifier.</param>
        /// <param name="projectName">The project name.</param>
        internal void SetProjectNameOnPlantManager(Guid guid, string projectName)
        {
            if (_guiMasterModule != null && !_guiMasterModule.IsGMCNull("plantManager"))
                _guiMasterModule.CallGMCMethod("plantManager", "SetProjectName",
                                               new Dictionary<string, object>
                                                   {
                                                       {"guid", guid},
                                                       {"projectName", projectName}
                                                   });
        }

        internal void RedrawSdc()
        {
            if (_guiMasterModule != null && !_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "ReDraw", null);
        }

        internal void SetProjectStatus(ProjectStatus projectStatus)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.SetProjectStatus(projectStatus);
        }

        internal void ClearFileName()
        {
            SetFileName(String.Empty);
        }

        internal void SetFileName(string fileName)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.SetFileName(fileName);
        }
        
        internal void RemoveSelectedDevices()
        {
            RemoveDevices(GetSelectedDeviceGuids(), true);
        }

        /// <summary>
        /// Removes the devices from the PlantManager and the data flow.
        /// </summary>
        /// <param name="devicesToBeRemoved">The devices to be removed.</param>
        /// <param name="removeFromPlantManager">if set to <c>true</c> remove from PlantManager.</param>

        internal void RemoveDevices(List<Guid> devicesToBeRemoved, bool removeFromPlantManager)
        {
            // Each guid leaves the plant manager (when asked) and then the data flow. One
            // validation with reason DeviceRemoved follows for the whole list, even when the list
            // is empty.
            foreach (Guid guid in devicesToBeRemoved)
            {
                if (removeFromPlantManager)
                    RemoveDeviceFromPlant(guid);

                RemoveDeviceFromDataFlow(guid);

            }
            Validate(devicesToBeRemoved, null, SVM.ValidationReason.DeviceRemoved);
        }


        private void RemoveDeviceFromDataFlow(Guid guid)
        {
            if (_multiProjectDataFlow != null)
                _multiProjectDataFlow.RemoveDevice(guid);
        }

        private void RemoveDeviceFromPlant(Guid guid)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.CallGMCMethod("plantManager", "RemoveDevice",
                                               new Dictionary<string, object>
                                                   {
                                                       {"guid", guid}
                                                   });
        }

        internal void Validate()
        {
            // A full validation: null guids, null paths and no specific reason.
            Validate(null, null, SVM.ValidationReason.None);
        }

        internal bool Validate(List<Guid> guids, List<string> modifiedLeaves, SVM.ValidationReason validationReason)
        {
            // Custom errors from the sdc are put into the validity group before the SVM is called.
            UpdateCustomErrors();
            if (_svmModule != null)
            {
                // Returns true once the SVM has been handed the plant XML and validation items.
                // False means no SVM exists, and ProjectModifiedByGuiMasterComponent then redraws
                // the sdc itself.
                _svmModule.Validate(_multiProjectDataFlow.GetPlantXml(), _multiProjectDataFlow.GetValidationItems(), guids, modifiedLeaves, validationReason);
                return true;
            }
            return false;
        }

        internal void UpdateCustomErrors()
        {
            // Without an sdc component, nothing changes. Otherwise the sdc must return a
            // List<ProjectValidity>; each entry is re-tagged with the current device guid only,
            // its items take that guid, and it is stored in the group before the GUI master's
            // validity flag is refreshed.
            if (_guiMasterModule.IsGMCNull("sdc"))
                return;
            object retObj;
            _guiMasterModule.CallGMCMethod("sdc", "GetCustomErrors", null, out retObj);
            
            List<ProjectValidity> customErrors = (List<ProjectValidity>)retObj;
            customErrors.ForEach(delegate(ProjectValidity projectValidity)
                                     {
                                         projectValidity.ResetGuids();
                                         projectValidity.AddGuid(_multiProjectDataFlow.GetCurrentGuid());
                                         projectValidity.SetItemsGuids();
                                         SetProjectValidity(projectValidity);
                                     });
            SetProjectValidityStatusOnGuiMaster();
        }

        /// <summary>
        /// Sets the validity of the device.
        /// </summary>
        /// <param name="projectValidity">The project validity.</param>
        internal void SetProjectValidity(ProjectValidity projectValidity)
        {
            if (_projectValidityGroup != null)
                _projectValidityGroup.SetProjectValidity(projectValidity);
        }

        internal void UpdateDevice(Device device)
        {
            // The device is refreshed from its project, and then every device is revalidated with
            // reason DeviceChanged, since guids is null.
            if (_multiProjectDataFlow != null)
                _multiProjectDataFlow.UpdateDeviceWithDataFromProject(device);
            Validate(null, null, SVM.ValidationReason.DeviceChanged);
        }

        internal void DoConfigureDevice()
        {
            // Uses the plant manager's selection; Guid.Empty, which comes back when there is no
            // plant manager, makes the next overload return at once.
            DoConfigureDevice(GetSelectedDeviceGuid());
        }

        internal void DoConfigureDevice(Guid deviceGuid)
        {
            if (deviceGuid == Guid.Empty)
                return;
            Control guiMasterControl = null;
            if (_guiMasterModule != null)
                guiMasterControl = _guiMasterModule.GetGuiMasterForm();
            try
            {
                // The wait cursor is cleared in finally. ConfigureDevice catches its own
                // exceptions, so the configuration menu and the "info" tab are set once it
                // returns.
                if (guiMasterControl != null)
                    guiMasterControl.Cursor = Cursors.Wait;
                ConfigureDevice(deviceGuid);
                if (_guiMasterModule != null)
                {
                    _guiMasterModule.SetMenu(AppAttributes.ConfigurationMenuKey);
                    SetSelectedTabOnMenu("info");
                }
            }
            finally
            {
                if (guiMasterControl != null)
                    guiMasterControl.Cursor = null;
            }
        }

        private void ConfigureDevice(Guid deviceGuid)
        {
            try
            {
                // The environment comes first, so the sdc module is created with this device's
                // resource manager and working folder. The project XML is then pushed with
                // ReplaceAll, only this device is validated, and the sdc is shown. A failure is
                // shown to the user without closing the application.
                DeviceAttributes deviceAttribute = SetEnvironment(deviceGuid);
                CreateAndInitSdcModule(deviceAttribute.DeviceFolder, deviceAttribute.SdcXmlFileName);
                SetProjectXmlOnSdc(CalraVia.Core.CommonEnums.SetProjectXmlAction.ReplaceAll);
                Validate(new List<Guid> { deviceGuid }, null, SVM.ValidationReason.AllOrNewDevices);
                ShowSdc();
            }
            catch (Exception ex)
            {
                CollectException(this, ex, false);
            }
        }

        private void CreateAndInitSdcModule(string deviceFolder, string sdcXmlFileName)
        {
            // Creating the module resets _sdcInited, so InitSdcComponents performs the component
            // initialisation for the new module; the theme is applied only when the sdc component
            // exists.
            CreateSdcModule(deviceFolder, sdcXmlFileName);
            InitSdcComponents();
            if (!_guiMasterModule.IsGMCNull("sdc"))
            {
                _guiMasterModule.GetWpfControlGUI("sdc", out UserControl sdcModule);
                ThemeHelper.ApplyTheme(sdcModule);
            }
        }

        private void InitSdcComponents()
        {
            if (_guiMasterModule.IsGMCNull("sdc"))
                return;
            // Initialisation runs once per module. On failure the message is logged and shown and
            // the application closes, so _sdcInited stays false.
            if (_sdcInited == false)
            {
                try
                {
                    LogHelper.LogTiming("Initializing Sdc components...");
                    _guiMasterModule.CallGMCMethod("sdc", "InitComponents", null);
                    SetLeafDescriptionsOnSVM();
                    LogHelper.LogTiming("Sdc components inited...");
                }
                catch (Exception ex)
                {
                    LogHelper.Log(ex.Message);
                    System.Windows.Forms.MessageBox.Show(ex.Message, AppAttributes.SoftwareFriendlyName,
                                                         System.Windows.Forms.MessageBoxButtons.OK,
                                                         System.Windows.Forms.MessageBoxIcon.Error);
                    CloseApplication();
                    return;
                }
                _sdcInited = true;
            }
        }

        internal void SetLeafDescriptionsOnSVM()
        {
            // Gives the SVM the sdc's leaf-description Hashtable; ChangeLanguage calls this again
            // so the descriptions follow the new language.
            if (_svmModule == null || _guiMasterModule.IsGMCNull("sdc"))
                return;
            object trash;
            _guiMasterModule.CallGMCMethod("sdc", "GetLeafDescriptionMapping", null, out trash);
            // The sdc must return a Hashtable or null; any other type makes the cast throw.
            _svmModule.HtLeafDescription = (Hashtable)trash;
        }

        private void CreateSdcModule(string basePath, string sdcXmlFileName)
        {
            LogHelper.LogTiming("Creating Sdc module...");
            // The working folder is null when no device helper is current. The device resource
            // manager passed along is whichever one SetEnvironment or start-up installed.
            DeviceDataFlowHelper helper = _multiProjectDataFlow.CurrentDeviceDataFlowHelper;
            string workingFolder = helper == null ? null : helper.GetWorkingFolder;
            _guiMasterModule.CreateSdcModule(basePath, sdcXmlFileName, workingFolder, Localize.GetCurrentDeviceRM(),
                                             AppAttributes.LocalizatorRegExps);
            _sdcInited = false;
            LogHelper.LogTiming("Sdc module created!");
        }

        internal void CreateBackOffice()
        {
            _guiMasterModule.CreateBackOffice(null);
        }

        private void SetProjectXmlOnSdc(CalraVia.Core.CommonEnums.SetProjectXmlAction action)
        {
            // With no current helper no XML is pushed, but the sdc still goes back to its first
            // step.
            if (_multiProjectDataFlow.CurrentDeviceDataFlowHelper != null)
                CallSetProjectXmlOnGuiMaster(_multiProjectDataFlow.CurrentDeviceDataFlowHelper.GetProjectXml(), action, null);
            GoToFirstSdcStep();
        }

        internal void ProjectModifiedByGuiMasterComponent(Dictionary<string, object> parameters)
        {
            // The dictionary must hold "sender" and "projectXml", because a missing key makes the
            // indexer throw; "modifiedPaths" and "managerId" are optional.
            object gmComponent = parameters["sender"];
            List<string> modifiedPaths = parameters.ContainsKey("modifiedPaths")
                                             ? (List<string>) parameters["modifiedPaths"]
                                             : null;

            // A null XML skips the update and storage below; validation still runs.
            XmlDocument projectXml = (XmlDocument)parameters["projectXml"];
            if (projectXml != null)
            {
                // When present, managerId is forwarded as "managerNotInvolved" together with the
                // new XML.
                Dictionary<string, object> addictionalParameters = parameters.ContainsKey("managerId")
                                                                       ? new Dictionary<string, object>
                                                                             {
                                                                                 {"managerNotInvolved", parameters["managerId"]}
                                                                             }
                                                                       : null;

                // The XML goes to the GUI master with ReplaceLeavesInGM, then becomes the current
                // helper's project XML and marks the project as modified.
                CallSetProjectXmlOnGuiMaster(projectXml,
                                             CalraVia.Core.CommonEnums.SetProjectXmlAction.ReplaceLeavesInGM,
                                             addictionalParameters);
                if (_multiProjectDataFlow.CurrentDeviceDataFlowHelper != null)
                {
                    _multiProjectDataFlow.CurrentDeviceDataFlowHelper.SetProjectXml(projectXml);
                    _multiProjectDataFlow.CurrentDeviceDataFlowHelper.SetModifiedProjectStatus();
                }
            }
            // Only the current device is validated, narrowed to the modified paths. Without an
            // SVM, Validate returns false and the sdc is redrawn directly.
            bool isValidating = Validate(new List<Guid> { _multiProjectDataFlow.GetCurrentGuid() }, modifiedPaths,
                     SVM.ValidationReason.PrjUpdate);

            if (!isValidating)
                RedrawSdc();
        }

        internal void ProjectResxModifiedByGuiMasterComponent(Dictionary<string, object> parameters)
        {
            // Only the modified status changes; no XML is stored and no validation runs.
            if (_multiProjectDataFlow != null)
                _multiProjectDataFlow.SetModifiedProjectStatus();
        }

        private void GoToFirstSdcStep()
        {
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "GoToStep",
                                               new Dictionary<string, object> {{"index", 0}});
        }

        private void CallUpdateValuesOnSdc(Hashtable valuesHt, ConvertionParameterTypes parameterTypes)
        {
            // Values go to the sdc with their parameter type, for example ParRead after
            // PcsChangeDevice has read the device.
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "UpdateValues",
                    new Dictionary<string, object> { {"htValues", valuesHt}, {"parameterTypes", parameterTypes} });
        }

        private void CallStartUpdatesMethodOnSdc()
        {
            // StartMonitoring calls this after starting the protocol operation, and StopMonitoring
            // calls the stop counterpart below.
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "StartUpdates", new Dictionary<string, object>());
        }

        private void CallStopUpdatesMethodOnSdc()
        {
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "StopUpdates", new Dictionary<string, object>());
        }

        private void SetWorkingFolder()
        {
            // With an sdc present, the current device helper must be set, since its working folder
            // is read.
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "SetWorkingFolder",
                                               new Dictionary<string, object>
                                                   {
                                                       {
                                                           "workingFolder",
                                                           _multiProjectDataFlow.CurrentDeviceDataFlowHelper.GetWorkingFolder
                                                           }
                                                   });
        }

        private DeviceAttributes SetEnvironment(Guid deviceGuid)
        {
            // The current guid is set first because GetResourceManager and CurrentDeviceAttribute
            // answer for the current device.
            _multiProjectDataFlow.SetCurrentGuid(deviceGuid);
            Localize.SetCurrentDeviceRM(_multiProjectDataFlow.GetResourceManager());
            DeviceAttributes deviceAttribute = _multiProjectDataFlow.CurrentDeviceAttribute;
            SetGuiMasterDeviceAttributes(deviceAttribute);
            return deviceAttribute;
        }

        private void ResetEnvironment()
        {
            // Clears the data-flow environment, the device texts and the GUI master's device
            // information in turn, undoing SetEnvironment; GetString then falls back to the
            // application texts.
            _multiProjectDataFlow.ClearEnvironment(false);
            Localize.ResetCurrentDeviceRM();
            ResetGuiMasterDeviceAttributes();
        }

        private void ResetGuiMasterDeviceAttributes()
        {
            if (_guiMasterModule == null)
                return;
            _guiMasterModule.ResetDeviceInformations();
        }


        private void SetGuiMasterDeviceAttributes(DeviceAttributes deviceAttributes)
        {
            if (_guiMasterModule == null)
                return;
            _guiMasterModule.SetDeviceInformations(deviceAttributes);
        }

        internal Guid GetSelectedDeviceGuid()
        {
            // Guid.Empty without a plant manager; otherwise the component's result is unboxed, so
            // it must be a Guid.
            if (_guiMasterModule.IsGMCNull("plantManager"))
                return Guid.Empty;
            object retObj;
            _guiMasterModule.CallGMCMethod("plantManager", "GetSelectedDeviceGuid", null, out retObj);
            return (Guid)retObj;
        }

        internal List<Guid> GetSelectedDeviceGuids()
        {
            // An empty list without a plant manager; a null result from the component is passed
            // through as null, which SaveProject checks.
            if (_guiMasterModule.IsGMCNull("plantManager"))
                return new List<Guid>();
            object retObj;
            _guiMasterModule.CallGMCMethod("plantManager", "GetSelectedDeviceGuids", null, out retObj);
            return (List<Guid>)retObj;
        }

        internal List<Device> GetSelectedDevices()
        {
            // Same contract as GetSelectedDeviceGuids; callers such as DownloadConfiguration check
            // for null and for an empty list.
            if (_guiMasterModule.IsGMCNull("plantManager"))
                return new List<Device>();
            object retObj;
            _guiMasterModule.CallGMCMethod("plantManager", "GetSelectedDevices", null, out retObj);
            return (List<Device>)retObj;
        }

        internal void ShowGUIMaster()
        {
            if (_guiMasterModule != null)
                _guiMasterModule.Show();
        }

        internal void CloseApplication()
        {
            // Modules are disposed before the WPF application shuts down, and Environment.Exit(0)
            // then ends the process, so no code after a call to this method runs.
            _moduleCreator.Dispose();
            Application.Current.Shutdown();
            Environment.Exit(0);
        }

        internal void SetNodesVisibilityOnSdc(List<GenericTreeItem> nodes)
        {
            // ModbusUtilities.GetTreeNodeStatus converts the tree items into the status form
            // passed to the sdc.
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "SetGuiItemsStatus",
                                               new Dictionary<string, object>
                                                   {
                                                       {"nodes", ModbusUtilities.GetTreeNodeStatus(nodes)}
                                                   });
        }

        internal void CollectException(object sender, Exception exception)
        {
            // This overload always closes the application after showing the error.
            CollectException(sender, exception, true);
        }

        internal void ValidationPerformed(ProjectValidityGroup projectValidityGroup)
        {
            // The new group replaces the old one before any view reads it. The GUI master flag,
            // the sdc (current device only), each device's plant and project validity, the list of
            // projects with errors, the blinking pane and the validity manager are then updated in
            // that order.
            _projectValidityGroup = projectValidityGroup;
            SetProjectValidityStatusOnGuiMaster();
            SetProjectValidityStatusOnSdc();
            UpdateDeviceValidityStatus();
            SetProjectWithErrorsOnValidityManager();
            SetProjectValidityStatusOnValidatorPane(projectValidityGroup);
            SetProjectValidityStatusOnValidityManager();
        }

        private void SetProjectValidityStatusOnValidatorPane(ProjectValidityGroup projectValidityGroup)
        {
            // Errors outrank warnings: any error makes the pane blink as Errors, otherwise any
            // warning makes it blink as Warnings, otherwise it gets BlinkType.None.
            bool hasErrors = projectValidityGroup.GetAllErrors().Count > 0;
            bool hasWarnings = projectValidityGroup.GetAllWarnings().Count > 0;
            if (hasErrors)
                _guiMasterModule.StartBlinkPane("validityManager", CalraVia.GUI.CommonComponents.Misc.BlinkType.Errors);
            else if (hasWarnings)
                _guiMasterModule.StartBlinkPane("validityManager", CalraVia.GUI.CommonComponents.Misc.BlinkType.Warnings);
            else
                _guiMasterModule.StartBlinkPane("validityManager", CalraVia.GUI.CommonComponents.Misc.BlinkType.None);
        }

        private void SetProjectValidityStatusOnSdc()
        {
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "ProjectValidated",
                                               new Dictionary<string, object>{{"val", _projectValidityGroup.GetProjectValidityGroupByGuid(_multiProjectDataFlow.GetCurrentGuid())}});
        }

        private void SetProjectValidityStatusOnValidityManager()
        {
            if (!_guiMasterModule.IsGMCNull("validityManager"))
                _guiMasterModule.CallGMCMethod("validityManager", "ProjectValidated",
                                               new Dictionary<string, object>
                                                   {{"prjValidityGroup", _projectValidityGroup}});
        }

        private void UpdateForLoggingOnValidityManager()
        {
            if (!_guiMasterModule.IsGMCNull("validityManager"))
                _guiMasterModule.CallGMCMethod("validityManager", "UpdateForLogging",
                                               new Dictionary<string, object>
                                                   {
                                                       {"prjValidityGroup", _projectValidityGroup}
                                                   });
        }

        private void SetProjectValidityStatusOnGuiMaster()
        {
            if (_guiMasterModule != null)
                _guiMasterModule.SetProjectValidity(_projectValidityGroup.IsValid());
        }

        internal void UpdateDeviceValidityStatus()
        {
            // Every guid in the data flow gets its plant manager state and its helper's project
            // flag refreshed from the stored group.
            List<Guid> guids = _multiProjectDataFlow.GetGuids();
            foreach (Guid guid in guids)
            {
                UpdateDeviceValidityOnPlantManager(guid);
                UpdateDeviceValidityOnProject(guid);
            }
        }

        private void UpdateDeviceValidityOnPlantManager(Guid guid)
        {
            // A device counts as valid here only when the group reports no errors of any kind for
            // it.
            bool isDeviceValid = _projectValidityGroup.HasDeviceSomeErrors(guid) == false;
            _guiMasterModule.CallGMCMethod("plantManager", "SetDeviceValidity",
                                           new Dictionary<string, object>
                                               {
                                                   {"guid", guid},
                                                   {"isValid", isDeviceValid}
                                               });
        }

        private void UpdateDeviceValidityOnProject(Guid guid)
        {
            // Only project errors count here, and devices without a helper are skipped.
            bool isProjectValid = _projectValidityGroup.HasDeviceProjectErrors(guid) == false;
            DeviceDataFlowHelper helper = _multiProjectDataFlow.GetDeviceDataFlowHelper(guid);
            if (helper != null)
                helper.SetProjectValidity(isProjectValid);
        }

        internal void CollectException(object sender, Exception exception, bool exitApplication)
        {
            // sender must not be null. The caption falls back to "Error" when the localized lookup
            // throws, and the message is built by ErrorManager with the application resources.
            if (sender == null)
                throw new ArgumentNullException("sender");
            string caption;
            try
            {
                caption = Localize.GetString("err.error");
            }
            catch (Exception)
            {
                caption = "Error";
            }
            System.Windows.Forms.MessageBox.Show(ErrorManager.GetErrorMessage(exception, Localize.ApplicationResourceManager), caption,
                                                 System.Windows.Forms.MessageBoxButtons.OK,
                                                 System.Windows.Forms.MessageBoxIcon.Error);
            if (exitApplication)
                CloseApplication();
        }

        internal void InitApplication()
        {
            // The file name is cleared before any start-up path runs.
            ClearFileName();

            // The NothingPanel visual mode wins over the application type and only installs the
            // first device's resources; application types not listed in the switch get no further
            // start-up.
            if (AppAttributes.VisualMode == GuiMasterVisualMode.NothingPanel)
            {
                InitNothingPanelApplication();
                return;
            }

            switch (AppAttributes.ApplicationType)
            {
                case AppType.MonoConfigurator:
                    InitMonoConfigApplication();
                    break;
                case AppType.MultiConfiguratorNoDeviceDef:
                    InitMultiConfigNoDeviceDefApplication();
                    break;
                case AppType.MultiConfigurator:
                    InitMultiConfigApplication();
                    break;
            }
        }

        private void InitNothingPanelApplication()
        {
            InitMonoConfigApplicationCommon();
        }

        private void InitMonoConfigApplication()
        {
            // A fresh guid and data-flow helper are created for the first device's type, and the
            // project opened into it is the default one, since true is passed as the
            // default-project flag as in OpenProject(bool).
            InitMonoConfigApplicationCommon();
            Guid deviceGuid = Guid.NewGuid();
            DeviceDataFlowHelper deviceDataFlowHelper = _multiProjectDataFlow.CreateDeviceDataFlowHelper(deviceGuid,
                                                                                                         _deviceAttributes.
                                                                                                             DeviceType.
                                                                                                             DeviceType);
            _multiProjectDataFlow.SetCurrentGuid(deviceGuid);
            string fileNameEmpty;
            _multiProjectDataFlow.OpenProject(deviceDataFlowHelper, true, out fileNameEmpty);
            CreateAndInitSdcModule(_deviceAttributes.DeviceFolder, _deviceAttributes.SdcXmlFileName);
            // The validity manager is configured only when both it and the sdc exist, with the
            // project owner id plus every id the sdc lists for its components.
            if (!_guiMasterModule.IsGMCNull("validityManager"))
            {
                List<int> ownerIds = new List<int> { ProjectValidityGroup.ProjectOwnerId };
                if (!_guiMasterModule.IsGMCNull("sdc"))
                {
                    object ids;
                    _guiMasterModule.CallGMCMethod("sdc", "GetSdcComponentsId", new Dictionary<string, object>(), out ids);
                    // The ids are added only when the sdc returned a List<int>.
                    if (ids is List<int>)
                        ownerIds.AddRange(ids as List<int>);
                    _guiMasterModule.CallGMCMethod("validityManager", "SetActiveConfiguration",
                                               new Dictionary<string, object>
                                                   {
                                                       {"ownerIds", ownerIds}
                                                   });
                }
            }
            SetGuiMasterDeviceAttributes(_deviceAttributes);
            // With isOnNew true, the project is marked as not saved, its file name is cleared and
            // it is validated with reason AllOrNewDevices.
            AfterOpenProjectOperations(true);
        }

        private void InitMonoConfigApplicationCommon()
        {
            // At least one device must be registered in AppAttributes, since FirstDeviceAttributes
            // is dereferenced here.
            _deviceAttributes = AppAttributes.FirstDeviceAttributes;
            Localize.SetCurrentDeviceRM(_deviceAttributes.ResManager);
        }

        private bool AfterOpenProjectOperations(bool isOnNew)
        {
            // Returns false without an sdc; otherwise it returns true after the steps below.
            if (_guiMasterModule == null || _guiMasterModule.IsGMCNull("sdc"))
                return false;
            if (!_guiMasterModule.IsGMCNull("sdc"))
            {
                // Calls Reset61KOSysAddress on the sdc and then resets its node styles to their
                // defaults.
                _guiMasterModule.CallGMCMethod("sdc", "Reset61KOSysAddress", new Dictionary<string, object>());
                ResetSDCComponentsStyles();
            }

            DeviceAttributes deviceAttribute = _multiProjectDataFlow.CurrentDeviceAttribute;
            // The project XML is pushed again only for devices that manage a project file;
            // CurrentDeviceAttribute must be set.
            if (deviceAttribute.ManageProjectFile && _multiProjectDataFlow.CurrentDeviceDataFlowHelper != null)
                CallSetProjectXmlOnGuiMaster(_multiProjectDataFlow.CurrentDeviceDataFlowHelper.GetProjectXml(), CalraVia.Core.CommonEnums.SetProjectXmlAction.ReplaceAll, null);
            GoToFirstSdcStep();
            SetWorkingFolder();
            // A new project is shown as not saved and with no file name; an opened one keeps its
            // name and status.
            if (isOnNew)
            {
                _multiProjectDataFlow.SetNotSavedProjectStatus();
                _multiProjectDataFlow.ResetFileName();
            }
            _guiMasterModule.SetSDCVisible();
            List<Guid> guids = new List<Guid> { _multiProjectDataFlow.GetCurrentGuid() };
            // Only the current device is validated: with AllOrNewDevices for a new project and
            // PrjUpdate otherwise.
            Validate(guids, null, isOnNew ? SVM.ValidationReason.AllOrNewDevices : SVM.ValidationReason.PrjUpdate);
            if (_multiProjectDataFlow.CurrentDeviceAttribute.LocalizerPresent)
                return true;
            return true;
        }

        internal void ExportDevice(bool isConfirmAsked, bool isSaveAs)
        {
            SaveProject(isConfirmAsked, isSaveAs);
        }

        internal void SaveProject(bool isConfirmAsked, bool isSaveAs)
        {
            // Only one device is saved at a time. Example: with two devices selected, the method
            // returns without saving; in a mono configurator with no plant manager the list is
            // empty, so the current guid is used.
            List<Guid> guids = GetSelectedDeviceGuids();
            if (guids == null)
                return;
            if (guids.Count == 0 && AppAttributes.ApplicationType == AppType.MonoConfigurator)
                guids.Add(_multiProjectDataFlow.GetCurrentGuid());
            if (guids.Count != 1)
                return;
            if (_multiProjectDataFlow != null)
                _multiProjectDataFlow.SaveProject(_guiMasterModule.GetGuiMasterForm(), guids[0], isConfirmAsked, isSaveAs);
        }

        internal bool AddDevice(Device device, string fileName, AddDeviceMode addDeviceMode, bool callValidation)
        {
            // Defaults are applied before the data flow sees the device. When the data flow
            // refuses it, nothing is added to DevicesCollection and false is returned.
            SetDeviceDefaultValues(device);
            if (!_multiProjectDataFlow.AddDevice(device, fileName, addDeviceMode))
                return false;
            string projectName;
            // The project name from the device's helper, when there is one, replaces the device's
            // own.
            if (_multiProjectDataFlow.GetDeviceDataFlowHelper(device.Guid).GetProjectName(out projectName))
                device.ProjectName = projectName;
            DevicesCollection.GetInstance().AddDevice(device);
            // Callers adding several devices pass false and validate all the new guids once
            // afterwards.
            if (callValidation)
                Validate(new List<Guid> { device.Guid }, null, SVM.ValidationReason.AllOrNewDevices);
            return true;
        }

        internal void ValidityItemDoubleClicked(ValidityItem item)
        {
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "ValidityItemDoubleClick",
                                               new Dictionary<string, object> { { "item", item } });
        }

        /// <summary>
        /// Without an sdc every step counts as enabled; otherwise the sdc's answer is unboxed, so
        /// it must be a bool.
        /// </summary>
        internal bool ValidityItemStepEnabled(ValidityItem item)
        {
            if (!_guiMasterModule.IsGMCNull("sdc"))
            {
                object stepEnabled;
                _guiMasterModule.CallGMCMethod("sdc", "VMValidityItemStepEnabled",
                                               new Dictionary<string, object> { { "item", item } }, out stepEnabled);
                return (bool)stepEnabled;
            }
            return true;
        }

        internal void AddDevicesToPlant(IList devices)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.AddDevicesToPlantManager(devices);
        }

        internal void CopyDevices()
        {
            try
            {
                bool isExecuted;
                // The paste item is refreshed only when the clipboard reports it took the guids;
                // any exception is logged and the menu is left as it was.
                DirectorClipboard.GetInstance().SetCopyAndPasteGuids(GetSelectedDeviceGuids(), out isExecuted);
                if (isExecuted)
                {
                    EnablePasteMenuItem(DirectorClipboard.GetInstance().IsPasteEnabled());
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log(ex.Message);
            }
        }

        /// <summary>
        /// Sets the name of the project.
        /// </summary>
        /// <param name="guid">The device identifier.</param>
        /// <param name="projectName">The project name.</param>
        /// <param name="modifiedByPlant">if set to <c>true</c> [modified by plant].</param>
        internal void SetProjectName(Guid guid, string projectName, bool modifiedByPlant)
        {
            // DevicesCollection always changes. The new name then goes to the side that did not
            // originate it: the data flow when the plant manager made the change, the plant
            // manager otherwise. The list of projects with errors and the plant XML are refreshed
            // after that.
            DevicesCollection.GetInstance().SetProjectName(guid, projectName);
            if (modifiedByPlant)
            {
                if (_multiProjectDataFlow != null)
                    _multiProjectDataFlow.SetProjectName(guid, projectName);
            }
            else
            {
                SetProjectNameOnPlantManager(guid, projectName);
            }
            AppHelper.Controller.SetProjectWithErrorsOnValidityManager();
            UpdateDeviceOnPlantXml(guid);
        }

        private void EnablePasteMenuItem(bool enable)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.EnablePasteMenuItem(enable);
        }

        private void SetSelectedTabOnMenu(string tabName)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.SetSelectedTab(tabName);
        }

        private void EnableMenuItems(List<string> keys, bool enable)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.EnableMenuItems(keys, enable);
        }

        private void ShowMenuItems(List<string> keys, bool show)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.ShowMenuItems(keys, show);
        }

        private void ResetSDCComponentsStyles()
        {
            if (!_guiMasterModule.IsGMCNull("sdc"))
                _guiMasterModule.CallGMCMethod("sdc", "ResetNodeStyleToDefault", null);
        }

        internal void LockGUI(bool isCursorHourglass)
        {
            // The hourglass flag is passed on to the GUI master's lock, and UnlockGUI releases the
            // lock.
            _guiMasterModule.Lock(isCursorHourglass);
        }

        internal void UnlockGUI()
        {
            _guiMasterModule.Unlock();
        }

        internal void LockMenuGUI()
        {
            _guiMasterModule.LockMenu();
        }

        internal void UnlockMenuGUI()
        {
            _guiMasterModule.UnlockMenu();
        }

        internal void LockConnectionManagerGUI()
        {
            _guiMasterModule.LockConnectionManager();
        }

        internal void UnlockConnectionManagerGUI()
        {
            _guiMasterModule.UnlockConnectionManager();
        }

        internal void PartialLockMenuGUI(List<string> keys)
        {
            // Locks only the menu items with the given keys; PartialUnlockMenuGUI takes the same
            // keys to release them.
            _guiMasterModule.PartialLockMenu(keys);
        }

        internal void PartialUnlockMenuGUI(List<string> keys)
        {
            _guiMasterModule.PartialUnlockMenu(keys);
        }

        internal void SelectDeviceInPlantManager(Dictionary<string, object> parameters)
        {
            if (!_guiMasterModule.IsGMCNull("plantManager3"))
                _guiMasterModule.CallGMCMethod("plantManager3", "SelectDevice", parameters);
        }
        internal void UpdateKOConfigSelectedKeyObject(Dictionary<string, object> parameters)
        {
            if (!_guiMasterModule.IsGMCNull("keyOConfig"))
                _guiMasterModule.CallGMCMethod("keyOConfig", "UpdateSelectedKeyObject", parameters);
        }
        internal void UpdateKOConfigAfterBusChange()
        {
            if (!_guiMasterModule.IsGMCNull("keyOConfig"))
                _guiMasterModule.CallGMCMethod("keyOConfig", "UpdateAfterBusChange", new Dictionary<string, object>());
        }

        internal void SetConnectionStateToPlantManager(bool isPlantConnected, string idDevice)
        {
            if (!_guiMasterModule.IsGMCNull("plantManager3"))
                _guiMasterModule.CallGMCMethod("plantManager3", "SetConnectionState",
                                               new Dictionary<string, object>
                                                   {
                                                       {"isPlantConnected", isPlantConnected}, {"idDevice", idDevice}
                                                   });
        }

        internal void SetConnectionStateToSCSScanner(bool isPlantConnected)
        {
            if (!_guiMasterModule.IsGMCNull("scsScanner"))
                _guiMasterModule.CallGMCMethod("scsScanner", "SetConnectionState",
                                               new Dictionary<string, object>
                                                   {
                                                       {"isPlantConnected", isPlantConnected}
                                                   });
        }

        internal void ChangePlantMenuItemStates(int deviceNumberInPlant)
        {
            // While a VC3 task runs, the menu is left as it is; unlike the selection overload,
            // this one does not remember the device count.
            if (_isVC3TaskWorking)
                return;
            _guiMasterModule.ChangePlantMenuItemStates(deviceNumberInPlant);
        }

        internal void ChangePlantMenuItemStates(DeviceSelectionModes deviceSelectionMode,
                                                List<BTDevice> selectedDevices)
        {
            // The selection is stored before the VC3 check, so the parameterless overload can
            // reapply it once the task has ended.
            _currentDeviceSelectionMode = deviceSelectionMode;
            _currentSelectedDevices = selectedDevices;
            
            if (_isVC3TaskWorking)
                return;
            _guiMasterModule.ChangePlantMenuItemStates(deviceSelectionMode, selectedDevices);
        }

        internal void ChangePlantMenuItemStates()
        {
            if (_isVC3TaskWorking)
                return;
            _guiMasterModule.ChangePlantMenuItemStates(_currentDeviceSelectionMode, _currentSelectedDevices);
        }
        internal void SetDataToKOConfig(DeviceSelectionModes deviceSelectionModes, List<BTDevice> selectedDevices)
        {
            try
            {
                // The wait cursor covers only the keyOConfig call and is cleared in finally, even
                // when the call throws.
                Mouse.OverrideCursor = Cursors.Wait;
                if (!_guiMasterModule.IsGMCNull("keyOConfig"))
                    _guiMasterModule.CallGMCMethod("keyOConfig", "setData",
                        new Dictionary<string, object>
                        {
                            { "deviceSelectionMode", deviceSelectionModes },
                            { "selectedDevices", selectedDevices }
                        });
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        internal void UpdatePlantManagerDevice(BTDevice selectedDevice)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                if (!_guiMasterModule.IsGMCNull("plantManager3"))
                    _guiMasterModule.CallGMCMethod("plantManager3", "UpdateDevice",
                    new Dictionary<string, object>
                        {
                            { "selectedDevice", selectedDevice }
                        });
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        internal void PasteDevices(List<Guid> clipboardGuids)
        {
            try
            {
                LogHelper.LogTiming("Start paste devices...");
                // Devices no longer in DevicesCollection are skipped.
                LogHelper.Log("Start Paste {0} devices...", clipboardGuids.Count);

                List<Device> pastedDevices = new List<Device>();

                foreach (Guid guid in clipboardGuids)
                {
                    Device device = DevicesCollection.GetInstance().GetDeviceByGuid(guid);
                    if (device == null)
                        continue;
                    // The clone's data-flow helper is copied from the original's guid before
                    // AddDevice, so the clone starts with the original's project data; validation
                    // is left to one pass after the loop.
                    Device clonedDevice = device.Clone();
                    _multiProjectDataFlow.CloneDataFlowHelper(device.Guid, clonedDevice.Guid);
                    AddDevice(clonedDevice, null, AddDeviceMode.CopyAndPaste, false);
                    pastedDevices.Add(clonedDevice);
                }

                // All pasted devices reach the plant manager together, and then the whole plant is
                // validated.
                AddDevicesToPlant(pastedDevices);
                Validate();
                LogHelper.Log("{0} devices pasted correctly!", clipboardGuids.Count);
                LogHelper.LogTiming("Devices pasted...");
            }
            catch (Exception ex)
            {
                // An exception ends the paste and is only logged; devices cloned before it stay
                // added.
                LogHelper.LogException(ex, "[ModuleCreator][PasteDevices]");
            }
        }

        private static void SetDeviceDefaultValues(Device device)
        {
            // An empty MacAddress or PasswordOpen gets a fixed default value; Description is
            // always overwritten with ProjectName.
            if (String.IsNullOrEmpty(device.MacAddress))
                device.MacAddress = "00:00:00:00:00:00";
            if (String.IsNullOrEmpty(device.PasswordOpen))
                device.PasswordOpen = "12345";
            device.Description = device.ProjectName;
        }

        private void InitMultiConfigApplication()
        {
            // Start-up order: blinking and plant-level owners for the validity pane first, then a
            // new plant with no save prompt, catalogue devices for the selector, an empty plant
            // manager, a network search that honours UseTestDevices, menu states for an empty
            // selection and the paste item from the clipboard.
            _guiMasterModule.SetBlinkingEnabledPane("validityManager");
            LogHelper.LogTiming("Setting active configuration on Validity Manager");
            _guiMasterModule.CallGMCMethod("validityManager", "SetActiveConfiguration",
                                           new Dictionary<string, object>
                                               {
                                                   {
                                                       "ownerIds",
                                                       new List<int>
                                                           {
                                                               ProjectValidityGroup.PlantOwnerId,
                                                               ProjectValidityGroup.MultiProjectOwnerId,
                                                               -103
                                                           }
                                                       }
                                               });

            LogHelper.LogTiming("Creating new plant...");
            NewPlant(true);
            LogHelper.LogTiming("New plant created!");
            LogHelper.LogTiming("Setting data to DeviceSelector...");
            SetDataToDeviceSelector();
            LogHelper.LogTiming("Data set to DeviceSelector!");
            LogHelper.LogTiming("Setting data to PlantManager...");
            SetEmptyDataToPlantManager();
            LogHelper.LogTiming("Data set to PlantManager!");
            LogHelper.LogTiming("Starting Network Search...");
            SetUseTestDevicesOnSearcher(AppAttributes.UseTestDevices);
            StartNetworkSearch();
            LogHelper.LogTiming("Network Search started!");
            ChangePlantMenuItemStates(DeviceSelectionModes.NothingSelected, new List<BTDevice>());
            EnablePasteMenuItem(DirectorClipboard.GetInstance().IsPasteEnabled());
        }

        private void InitMultiConfigNoDeviceDefApplication()
        {
            // For this application type NewPlant(true) also runs PerformCommonInitTasks, so the
            // components get their data there; an empty ProjectValidity is stored afterwards.
            LogHelper.LogTiming("db folder cleaned!");
            LogHelper.LogTiming("Creating new plant...");
            NewPlant(true);
            LogHelper.LogTiming("New plant created!");
            LogHelper.LogTiming("Setting project validity...");
            SetProjectValidity(new ProjectValidity());
            LogHelper.LogTiming("Project validity set!");
        }

        internal void NewProject()
        {
            OpenProject(true);
        }

        internal void OpenProject()
        {
            OpenProject(false);
        }

        private void OpenProject(bool openDefaultProject)
        {
            // The old guid is kept so that the old project can be made current again if opening
            // fails.
            Guid currentGuid = _multiProjectDataFlow.GetCurrentGuid();
            Guid newGuid = Guid.NewGuid();
            bool isSuccessful = true;
            try
            {
                // The save prompt appears only for a modified or unsaved project; answering No
                // opens the next project without saving.
                if (AskIfUserWantToSaveTheProjectIfNecessary())
                    SaveProject(false, false);
                // The old helper is marked temporary before a new helper, with a new guid and the
                // device type of _deviceAttributes, becomes current.
                _multiProjectDataFlow.SetDeviceDataFlowHelperTemporary(currentGuid, true);
                DeviceDataFlowHelper deviceDataFlowHelper = _multiProjectDataFlow.CreateDeviceDataFlowHelper(newGuid,
                                                                                                             _deviceAttributes.
                                                                                                                 DeviceType.
                                                                                                                 DeviceType);
                _multiProjectDataFlow.SetCurrentGuid(newGuid);
                Localize.SetCurrentDeviceRM(_multiProjectDataFlow.GetResourceManager());
                string fileName;
                if (_multiProjectDataFlow.OpenProject(deviceDataFlowHelper, openDefaultProject, out fileName))
                {
                    AfterOpenProjectOperations(true);

                    // There are three outcomes. A default project has no file name and is not
                    // saved. A classic .prj file keeps its name and counts as saved and not
                    // converted. Any other file is renamed to .prj, for example "old.xyz" to
                    // "old.prj", and counts as not saved and converted.
                    if (openDefaultProject )
                    {
                        _multiProjectDataFlow.ResetFileName();
                        _multiProjectDataFlow.SetNotSavedProjectStatus();
                    }
                    else if (AppAttributes.IsClassicProjectExtension(fileName))
                    {
                        _multiProjectDataFlow.SetNotConvertedProject();
                        _multiProjectDataFlow.SetFileName(fileName);
                        _multiProjectDataFlow.SetSavedProjectStatus();
                    }
                    else
                    {
                        string assignedFileName = AppAttributes.AssignClassicExtensionToProject(fileName);
                        _multiProjectDataFlow.SetFileName(assignedFileName);
                        _multiProjectDataFlow.SetNotSavedProjectStatus();
                        _multiProjectDataFlow.SetConvertedProject();
                    }
                }
                else
                {
                    isSuccessful = false;
                }
            }
            catch (Exception ex)
            {
                isSuccessful = false;
                CollectException(this, ex, false);
            }

            // On success the old device leaves the validity group and the data flow. On failure or
            // exception the new one does, and the old guid becomes current again.
            if (isSuccessful)
                RemoveGuid(currentGuid);
            else
            {
                RemoveGuid(newGuid);
                _multiProjectDataFlow.SetCurrentGuid(currentGuid);
            }
        }

        private bool IsCurrentProjectModifiedOrNotSaved()
        {
            if (_multiProjectDataFlow == null)
                return false;
            // False without a data flow, so no save prompt is shown.
            return _multiProjectDataFlow.IsCurrentProjectModified() || _multiProjectDataFlow.IsCurrentProjectSaved() == false;
        }

        internal void ImportDevice()
        {
                // The wait cursor is set before try and cleared in finally, including on the early
                // returns below.
                Mouse.OverrideCursor = Cursors.Wait;
            try
            {
                DialogsManager.Update(_deviceAttributes);
                // Without a plant manager the import goes into the current device, and
                // AfterOpenProjectOperations(false) then pushes the XML again and validates with
                // PrjUpdate.
                if (_guiMasterModule.IsGMCNull("plantManager"))
                {
                    bool isReverseImported = _multiProjectDataFlow.Import(null, _multiProjectDataFlow.GetCurrentGuid());
                    if (isReverseImported) AfterOpenProjectOperations(false);
                }
                else
                {
                    bool isCancelled;
                    string prjFileName = DialogsManager.OpenPrj(out isCancelled);
                    if (isCancelled)
                        return;
                    DeviceAttributes deviceAttributeToBeImported = null;
                    // The first registered device whose attributes ProjectFileHelper relates to
                    // the file is used; if none matches, a warning naming the file is shown.
                    foreach (DeviceAttributes attribute in AppAttributes.GetDeviceAttributes())
                        if (ProjectFileHelper.IsPrjFileRelatedToDevice(prjFileName, attribute))
                        {
                            deviceAttributeToBeImported = attribute;
                            break;
                        }
                    if (deviceAttributeToBeImported == null)
                    {
                        System.Windows.Forms.MessageBox.Show(null, String.Format(Localize.GetString("err.PrjFileNotManagedByApplication"), prjFileName),
                                                             AppAttributes.SoftwareFriendlyName,
                                                             System.Windows.Forms.MessageBoxButtons.OK,
                                                             System.Windows.Forms.MessageBoxIcon.Warning);
                        return;
                    }
                    Device device = DevicesFromCatalogue.GetInstance().GetDeviceByIdItem(deviceAttributeToBeImported.IdItem);
                    // The catalogue device gets a new PlantGuid before it is added in Import mode,
                    // validated and shown in the plant manager.
                    device.PlantGuid = Guid.NewGuid();
                    AddDevice(device, prjFileName, AddDeviceMode.Import, true);
                    AddDevicesToPlant(new[] { device });
                }
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        private void RemoveGuid(Guid guid)
        {
            // Removes the device from both the validity group and the data flow.
            _projectValidityGroup.RemoveGuid(guid);
            _multiProjectDataFlow.RemoveDevice(guid);
        }
        

        internal void NewPlant()
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                // The public entry passes false, so the user may be asked to save a modified plant
                // first.
                NewPlant(false);
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        private void NewPlant(bool isStart)
        {
            try
            {
                // The flag keeps SetModifiedPlantStatus quiet while the plant is rebuilt; finally
                // clears it and the wait cursor, even after a cancel.
                _isCreatingPlant = true;
                Mouse.OverrideCursor = Cursors.Wait;
                bool dialogResponseIsCancel = false;
                // At start-up nothing is asked. Otherwise a modified plant prompts the user, and
                // Cancel in the save dialog leaves the current plant in place.
                if (!isStart && AskIfUserWantToSaveThePlant())
                {
                    bool dialogResponseIsNo;
                    SavePlant(false, false, out dialogResponseIsCancel, out dialogResponseIsNo);
                }
                if (dialogResponseIsCancel)
                    return;
                _multiProjectDataFlow.NewPlant();
                // Multi configurators empty the plant manager and DevicesCollection. The
                // no-device-def type resets its secondary plant and, after validation, sends fresh
                // data to its components.
                if (AppAttributes.ApplicationType == AppType.MultiConfigurator) 
                {
                    _guiMasterModule.ClearDevicesOnPlantManager();
                    DevicesCollection.GetInstance().ClearDevices();
                }
                if (AppAttributes.ApplicationType == AppType.MultiConfiguratorNoDeviceDef)
                    _multiProjectDataFlow.NewPlantSecondary();
                Validate();
                if (AppAttributes.ApplicationType == AppType.MultiConfiguratorNoDeviceDef)
                    PerformCommonInitTasks(true);
            }
            finally
            {
                _isCreatingPlant = false;
                Mouse.OverrideCursor = null;
            }
        }

        internal void ResetSecondaryPlant()
        {
            _multiProjectDataFlow.NewPlantSecondary();
            SetDataToSCSScanner();
        }

        internal void OpenPlant()
        {
            bool dialogResponseIsCancel;
            // Cancel in the save dialog stops the open; answering No to the prompt opens the plant
            // without saving.
            if (AskIfUserWantToSaveThePlant())
            {
                bool dialogResponseIsNo;
                SavePlant(false, false, out dialogResponseIsCancel, out dialogResponseIsNo);
                if (dialogResponseIsCancel)
                    return;
            }
            try
            {
                bool isCancelled;
                bool isOpeningSuccessfull = _multiProjectDataFlow.OpenPlant(AppAttributes.SoftwareFriendlyName,
                                                                            _guiMasterModule.GetGuiMasterForm(),
                                                                            out isCancelled);
                // A failed or cancelled open returns before anything in the GUI changes.
                if (!isOpeningSuccessfull)
                    return;
                _isCreatingPlant = true;
                Mouse.OverrideCursor = Cursors.Wait;
                // The no-device-def type rebuilds its components through PerformCommonInitTasks.
                // The other types rebuild devices from the saved plant by code and replace the
                // contents of the plant manager and DevicesCollection with them.
                if (AppAttributes.ApplicationType == AppType.MultiConfiguratorNoDeviceDef)
                {
                    PerformCommonInitTasks(false);
                }
                else
                {
                    List<Device> devices = GetDevicesFromPlantDevices(_multiProjectDataFlow.GetDevices());
                    _guiMasterModule.ClearDevicesOnPlantManager();
                    DevicesCollection.GetInstance().ClearDevices();
                    AddDevicesToPlant(devices);
                    DevicesCollection.GetInstance().AddDevices(devices);
                }
                Validate();
            }
            catch (Exception ex)
            {
                string message;
                // A BTException's own message is shown; anything else gets the localized generic
                // text.
                if (ex is BTException)
                    message = (ex as BTException).Message;
                else
                    message = Localize.GetString("err.unableOpenPlant");
                System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName,
                                                     System.Windows.Forms.MessageBoxButtons.OK,
                                                     System.Windows.Forms.MessageBoxIcon.Warning);
            }
            finally
            {
                _isCreatingPlant = false;
                Mouse.OverrideCursor = null;
            }
        }

        private void PerformCommonInitTasks(bool isStart)
        {
            // The components first learn the plant guid, which is the data flow's current guid;
            // the device selector is filled only at start-up. SetDataToPlantManager3 throws when
            // the flat plant is null, and that exception reaches the caller.
            LogHelper.LogTiming("Setting plant guid to ProjectView...");
            SetPlantGuidToProjectView();
            LogHelper.LogTiming("Guid set to ProjectView!");
            LogHelper.LogTiming("Setting plant guid to KeyOConfig...");
            SetPlantGuidToKeyOConfig();
            LogHelper.LogTiming("Guid set to KeyOConfig!");
            if (isStart)
            {
                LogHelper.LogTiming("Setting data to DeviceSelector...");
                SetDataToDeviceSelector();
                LogHelper.LogTiming("Data set to DeviceSelector!");
            }
            LogHelper.LogTiming("Setting data to PlantManager...");
            SetDataToPlantManager3();
            LogHelper.LogTiming("Data set to PlantManager!");
            LogHelper.LogTiming("Setting data to ProjectView...");
            SetDataToProjectView();
            LogHelper.LogTiming("Data set to ProjectView!");
            LogHelper.LogTiming("Setting data to SCSScanner...");
            SetDataToSCSScanner();
            LogHelper.LogTiming("Data set to SCSScanner...");
            LogHelper.LogTiming("Starting Network Search...");
            StartNetworkSearch();
            LogHelper.LogTiming("Network Search started!");
        }

        private List<Device> GetDevicesFromPlantDevices(IEnumerable<PlantDevice> plantDevices)
        {
            List<Device> devices = new List<Device>();
            // Plant devices whose code does not resolve in the database are left out.
            foreach (PlantDevice plantDevice in plantDevices)
            {
                Device device;
                if (GetDeviceFromPlantDevice(plantDevice, out device))
                    devices.Add(device);
            }
            return devices;
        }

        private bool GetDeviceFromPlantDevice(PlantDevice plantDevice, out Device device)
        {
            Device userSelectedDevice;
            // A new Device is built from the catalogue device found by code, and the saved IP
            // address, MAC address, password, service pack and plant guid are copied onto it.
            if (GetDeviceByCode(plantDevice.Code, out userSelectedDevice))
            {
                device = new Device(userSelectedDevice.CatalogueDevice);
                device.IPAddress = plantDevice.IPAddress;
                device.MacAddress = plantDevice.MacAddress;
                device.PasswordOpen = plantDevice.PasswordOpen;
                device.ServicePack = plantDevice.ServicePack;
                device.PlantGuid = plantDevice.Guid;
                return true;
            }
            device = null;
            return false;
        }

        internal void SavePlant(bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel,
                                out bool dialogResponseIsNo)
        {
            // The software's friendly name is passed as the project name.
            SavePlant(AppAttributes.SoftwareFriendlyName, isConfirmAsked, isSaveAs, out dialogResponseIsCancel,
                      out dialogResponseIsNo);
        }

        internal void SavePlant(string projectName, bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel,
                                out bool dialogResponseIsNo)
        {
            // The dialog outcome comes back through the out flags: Cancel and No separately.
            _multiProjectDataFlow.SavePlant(projectName, _guiMasterModule.GetGuiMasterForm(), isConfirmAsked, isSaveAs,
                                            out dialogResponseIsCancel, out dialogResponseIsNo);
        }

        private bool AskIfUserWantToSaveThePlant()
        {
            // Prompts only when the plant is modified; false means either that nothing changed or
            // that the user answered No.
            if (_multiProjectDataFlow.IsPlantModified() && AskSomethingToUser("askSavePlant"))
                return true;
            return false;
        }

        private bool AskIfUserWantToSaveTheProjectIfNecessary()
        {
            if (IsCurrentProjectModifiedOrNotSaved() && AskIfUserWantToSaveTheProject())
                return true;
            return false;
        }

        private static bool AskIfUserWantToSaveTheProject()
        {
            return AskSomethingToUser("askSaveProject");
        }

        private static bool AskSomethingToUser(string textKey)
        {
            // A Yes/No box with the localized text. Underscores in the software name become spaces
            // in the caption, so "My_Tool" shows as "My Tool".
            System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show(Localize.GetString(textKey),
                                                   AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                                                   System.Windows.Forms.MessageBoxButtons.YesNo,
                                                   System.Windows.Forms.MessageBoxIcon.Warning);
            return dialogResult == System.Windows.Forms.DialogResult.Yes;
        }

        private void StartNetworkSearch()
        {
            // The search starts only when the searcher component exists.
            if (!_guiMasterModule.IsGMCNull("upnpSearcher"))
                _guiMasterModule.CallGMCMethod("upnpSearcher", "NetworkSearch", null);
        }

        private void SetUseTestDevicesOnSearcher(bool useTestDevices)
        {
            if (!_guiMasterModule.IsGMCNull("upnpSearcher"))
                _guiMasterModule.CallGMCMethod("upnpSearcher", "UseTestDevices", new Dictionary<string, object> { { "UseTestDevicesPar", useTestDevices } });
        }

        private void SetDataToDeviceSelector()
        {
            if (_guiMasterModule.IsGMCNull("deviceSelector"))
                return;
            LogHelper.LogTiming("Retrieving devices from DB");
            IEnumerable<Device> devices;
            // The no-device-def type lists every device, the others only catalogue devices marked
            // Visible. The same set is stored in DevicesFromCatalogue, where ImportDevice looks
            // devices up by item number.
            if (AppAttributes.ApplicationType == AppType.MultiConfiguratorNoDeviceDef)
                devices = GetEveryDevice();
            else
                devices = GetEveryVisibleDevice();
            DevicesFromCatalogue.GetInstance().AddDevices(devices);
            // Count() enumerates the sequence; an empty set is logged as no device found.
            int deviceNumber = devices.Count();
            ObservableCollection<Device> observableDevices = new ObservableCollection<Device>(devices);
            LogHelper.LogTiming("Devices retrieved!");
            LogHelper.Log(deviceNumber != 0
                              ? String.Format("{0} devices found and managed by application", deviceNumber)
                              : "No device found for application in DB");
            LogHelper.Log("Setting data to DeviceSelector...");
            _guiMasterModule.CallGMCMethod("deviceSelector", "setData",
                                           new Dictionary<string, object>
                                               {
                                                   {"devices", observableDevices}
                                               });
        }

        private void UnbindDataFromPlantManager3()
        {
            if (_guiMasterModule.IsGMCNull("plantManager3"))
                return;
            // Detaches the plant manager's data; PerformCommonInitTasks sets it again through
            // SetDataToPlantManager3.
            _guiMasterModule.CallGMCMethod("plantManager3", "unbindData", new Dictionary<string, object>());
        }

        private void SetDataToPlantManager3()
        {
            try
            {
                LogHelper.Log("[SetDataToPlantManager3] DEBUG 1");
                if (_guiMasterModule.IsGMCNull("plantManager3"))
                    return;
                LogHelper.LogTiming("Retrieving devices from plant");
                LogHelper.Log("[SetDataToPlantManager3] DEBUG 2");
                SafeObservableCollection<BTDevice> devices = DatabaseManager.GetInstance().VCBTFlatPlant;
                LogHelper.Log("[SetDataToPlantManager3] DEBUG 3");
                // A null flat plant is logged and thrown; the catch below logs again and rethrows
                // it to the caller.
                if (devices == null)
                {
                    LogHelper.Log("[SetDataToPlantManager3] DEBUG ConnectorInterface.BTFlatPlant is null!");
                    throw new Exception("ConnectorInterface.BTFlatPlant is null!");
                }
                int deviceNumber = devices.Count;
                LogHelper.Log("[SetDataToPlantManager3] DEBUG 4");
                LogHelper.LogTiming("Devices retrieved!");
                LogHelper.Log(deviceNumber != 0
                                  ? String.Format("{0} devices found in project", deviceNumber)
                                  : "No device found for project in DB");
                LogHelper.Log("Setting data to PlantManager...");
                _guiMasterModule.CallGMCMethod("plantManager3", "setData",
                    new Dictionary<string, object>
                    {
                        {"devices" , devices}
                    });
                LogHelper.Log("[SetDataToPlantManager3] DEBUG 5");
            }
            catch (Exception)
            {
                LogHelper.Log("[SetDataToPlantManager3] DEBUG ERROR!");
                throw;
            }
        }

        private void SetDataToSCSScanner()
        {
            if (_guiMasterModule.IsGMCNull("scsScanner"))
                return;
            LogHelper.LogTiming("Retrieving devices from plant 2");
            // The scanner shows the flat plant of the second connector, which ResetSecondaryPlant
            // refreshes after resetting the secondary plant.
            SafeObservableCollection<BTDevice> devices = DatabaseManager.GetInstance().ConnectorInterface2.BTFlatPlant;
            LogHelper.Log("Setting data to SCSScanner...");
            _guiMasterModule.CallGMCMethod("scsScanner", "setData",
                                           new Dictionary<string, object>
                                               {
                                                   {"devices", devices}
                                               });
        }

        private void SetDataToProjectView()
        {
            LogHelper.Log("ProjectView not binded, skipping SetDataToProjectView()...");
        }

        private void SetPlantGuidToProjectView()
        {
            if (!_guiMasterModule.IsGMCNull("projectView"))
            {
                // The data flow's current guid is sent as the plant guid.
                LogHelper.LogTiming("Setting plant guid " + _multiProjectDataFlow.GetCurrentGuid() + " to ProjectView...");
                _guiMasterModule.CallGMCMethod("projectView", "setPlantGuid",
                                               new Dictionary<string, object>
                                                   {{"guid", _multiProjectDataFlow.GetCurrentGuid()}});
            }
        }

        private void SetPlantGuidToKeyOConfig()
        {
            if (!_guiMasterModule.IsGMCNull("keyOConfig"))
            {
                LogHelper.LogTiming("Setting plant guid " + _multiProjectDataFlow.GetCurrentGuid() + " to KeyOConfig...");
                _guiMasterModule.CallGMCMethod("keyOConfig", "setPlantGuid",
                                               new Dictionary<string, object>
                                                   {{"guid", _multiProjectDataFlow.GetCurrentGuid()}});
            }
        }

        private void SetEmptyDataToPlantManager()
        {
            if (!_guiMasterModule.IsGMCNull("plantManager"))
            {
                LogHelper.Log("Setting data(empty) to PlantManager...");
                // The plant manager starts with an empty device collection.
                _guiMasterModule.CallGMCMethod("plantManager", "setData",
                                               new Dictionary<string, object> {{"devices", new ObservableCollection<Device>()}});
            }
        }
        

        private static bool GetDeviceByCode(string deviceCode, out Device device)
        {
            string errorMessage;
            // True only when a device came back and the error message is empty; a device returned
            // together with an error message counts as not found.
            device = DatabaseManager.GetInstance().GetDeviceInfoByCode(deviceCode, out errorMessage);
            return device != null && String.IsNullOrEmpty(errorMessage);
        }

        private static bool GetDevicesByIdItem(int idItem, out IEnumerable<Device> devices)
        {
            string errorMessage;
            devices = DatabaseManager.GetInstance().GetDevicesByIdItem(idItem, out errorMessage);
            return devices != null && String.IsNullOrEmpty(errorMessage);
        }

        private static IEnumerable<Device> GetDevicesByIdItems(IEnumerable<int> ids)
        {
            List<Device> devices = new List<Device>();
            foreach (int id in ids)
            {
                LogHelper.Log(string.Format("Retrieving device(ID_ITEM = {0}) from DB...", id));
                IEnumerable<Device> dev;
                if (GetDevicesByIdItem(id, out dev))
                {
                    devices.AddRange(dev);
                    LogHelper.Log(string.Format("Device(ID_ITEM = {0}) retrieved!", id));
                }
                else
                {
                    LogHelper.Log(string.Format("Device(ID_ITEM = {0}) not found!", id));
                }
            }
            return devices;
        }

        public static ObservableCollection<Device> GetEveryDevice()
        {
            string errorMessage;
            // The database's error message is discarded, and the collection is returned as the
            // database gives it.
            return DatabaseManager.GetInstance().GetEveryDevice(out errorMessage);
        }

        private static IEnumerable<Device> GetEveryVisibleDevice()
        {
            // Filtered lazily on CatalogueDevice.Visible over the collection fetched once.
            return GetEveryDevice().Where(dev => dev.CatalogueDevice.Visible);
        }

        private void CallSetProjectXmlOnGuiMaster(XmlDocument projectXml,
                                                  CalraVia.Core.CommonEnums.SetProjectXmlAction action,
                                                  Dictionary<string, object> addictionalParameters)
        {
            if (_guiMasterModule != null)
                _guiMasterModule.SetProjectXml(projectXml, action, addictionalParameters);
        }

        internal void AddDraggedDevices(IList devices)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                List<Device> addedDevices = new List<Device>();
                // The no-device-def type hands the dragged items straight to the plant manager,
                // without the data flow and without validation.
                if (AppAttributes.ApplicationType != AppType.MultiConfiguratorNoDeviceDef)
                {
                    List<Guid> guids = new List<Guid>();
                    foreach (Device device in devices)
                    {
                        // Each device gets a new PlantGuid and is added without validation;
                        // refused devices are logged when they have a type. One validation for all
                        // added guids follows the loop.
                        device.PlantGuid = Guid.NewGuid();
                        if (AddDevice(device, null, AddDeviceMode.DragDrop, false))
                        {
                            addedDevices.Add(device);
                            guids.Add(device.PlantGuid);
                        }
                        else if (device.DeviceType != null)
                            LogHelper.Log("Unable to import dragged device -> {0}", device.DeviceType);
                    }
                    Validate(guids, null, SVM.ValidationReason.AllOrNewDevices);
                }
                AddDevicesToPlant(AppAttributes.ApplicationType == AppType.MultiConfiguratorNoDeviceDef
                                      ? devices
                                      : addedDevices);

                // Devices are refreshed from their project data after they appear in the plant
                // manager.
                if (AppAttributes.ApplicationType != AppType.MultiConfiguratorNoDeviceDef)
                    foreach (Device device in addedDevices)
                        _multiProjectDataFlow.UpdateDeviceWithDataFromProject(device);
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        internal void ShowApplicationInfo(object sender)
        {
            try
            {
                // The splash window is shown modally; an error is reported without closing the
                // application.
                var splash = new SplashFormWpf();
                splash.ShowDialog();
            }
            catch (Exception ex)
            {
                CollectException(sender, ex, false);
            }
        }

        internal void ShowSupportedVersions()
        {
            // The mono configurator's device is used first, then the data flow's current device;
            // with neither, the form is not shown. A range equal to "all" is replaced by the
            // localized word; other ranges are shown as written and must not be null.
            DeviceAttributes deviceAttribute = _deviceAttributes ?? _multiProjectDataFlow.CurrentDeviceAttribute;
            if (deviceAttribute == null)
            {
                LogHelper.Log("[AppController][ShowSupportedVersions] Unable to show supported versions form! Current device not set correctly");
                return;
            }
            SupportedVersionsForm supportedVersionsForm = new SupportedVersionsForm();
            ThemeHelper.ApplyTheme(supportedVersionsForm);
            supportedVersionsForm.SetCaptions(Localize.GetString("suppVersionsForm.title"),
                Localize.GetString("suppVersionsForm.buttonOk"),
                Localize.GetString("suppVersionsForm.model.text"),
                deviceAttribute.DeviceFriendlyName,
                Localize.GetString("suppVersionsForm.upl.text"),
                (deviceAttribute.UplRange.Equals("all") ? Localize.GetString("suppVersionsForm.all") : deviceAttribute.UplRange),
                Localize.GetString("suppVersionsForm.dwn.text"),
                (deviceAttribute.DwnRange.Equals("all") ? Localize.GetString("suppVersionsForm.all") : deviceAttribute.DwnRange),
                Localize.GetString("suppVersionsForm.upd.text"),
                (deviceAttribute.UpdRange.Equals("all") ? Localize.GetString("suppVersionsForm.all") : deviceAttribute.UpdRange));
            supportedVersionsForm.ShowDialog();
        }
        private String GetImportedMhzFileName()
        {
            String dir = _multiProjectDataFlow.CurrentDeviceAttribute.BabelfishMHZDir;
            if (dir == null)
                return String.Empty;
            DeviceDataFlowHelper helper = _multiProjectDataFlow.CurrentDeviceDataFlowHelper;
            if (helper == null)
                return String.Empty;
            string mhzDir = Path.Combine(helper.GetWorkingFolder, dir);
            return Path.Combine(mhzDir, "mhz.mhz");
        }

        internal void ExportCsv()
        {
            // The sdc's CSV export offers the My Documents folder as its default path.
            if (_guiMasterModule != null && !_guiMasterModule.IsGMCNull("sdc"))
            {
                _guiMasterModule.CallGMCMethod("sdc", "ExportCSV",
                    new Dictionary<string, object>
                                               {
                                                   {"defaultPath", AppFolderManager.MyDocumentsFolder}
                                               });
            }
        }

        internal bool ChangeLanguage(object sender, string languageCode)
        {
            bool isSuccessful;
            try
            {
                // The new common and application managers load first. On failure a BTException is
                // raised with a text from the old language, which TryInitResManager left in place.
                if (!Localize.TryInitResManager(languageCode))
                    throw new BTException(Localize.GetString("err.UnableInitResourceManager"));
                // Device resource managers are rebuilt for the new language, and the lookup table
                // is replaced before any device manager is chosen.
                AppAttributes.InitResManagers();
                Localize.DeviceTypeResourceManagers = AppAttributes.GetDeviceTypeResManagers();
                DialogsManager.ChangeLanguage();
                // With a current device, the manager is found by its device type in the new table;
                // otherwise the mono configurator's device manager is used.
                if (!_multiProjectDataFlow.GetCurrentGuid().Equals(Guid.Empty))
                {
                    if (_multiProjectDataFlow.CurrentDeviceAttribute != null)
                        Localize.SetCurrentDeviceRM(_multiProjectDataFlow.CurrentDeviceAttribute.DeviceType);
                }
                else if (_deviceAttributes != null)
                {
                    Localize.SetCurrentDeviceRM(_deviceAttributes.ResManager);
                }
                // Every component then switches language with the new application and device
                // managers.
                _guiMasterModule.ChangeLanguagesOnEveryGMC(languageCode, Localize.ApplicationResourceManager,
                                                           Localize.GetCurrentDeviceRM());
                // The SVM gets new leaf descriptions and device managers and then revalidates, so
                // validity messages are produced again in the new language.
                SetLeafDescriptionsOnSVM();
                if (_svmModule != null)
                {
                    _svmModule.SetDeviceTypeResourceManager(AppAttributes.GetDeviceTypeResManagers());
                    _svmModule.ChangeLanguage(languageCode, Localize.ApplicationResourceManager);
                    Validate();
                }
                if (_multiProjectDataFlow != null)
                {
                    // An unsaved project loses its file name after the data flow has changed
                    // language.
                    _multiProjectDataFlow.ChangeLanguage();
                    if (!_multiProjectDataFlow.IsCurrentProjectSaved())
                        _multiProjectDataFlow.ResetFileName();
                }
                isSuccessful = true;
            }
            catch (Exception ex)
            {
                // The two-argument CollectException shows the error and closes the application.
                CollectException(this, ex);
                isSuccessful = false;
            }
            return isSuccessful;
        }

        internal void UpdateFirmware()
        {
            // When a specific behavior handles the firmware update itself, PcsChangeDevice reloads
            // the device afterwards if monitoring is enabled. Otherwise the mono configurator
            // updates its current device and multi configurators update the allowed selection; the
            // data flow must be a PlantDataFlowHelper.
            if (SpecificBehaviorsManager.GetInstance().CustomFwUpdate())
            {
                if (AppAttributes.MonitoringEnabled)
                    AppHelper.Controller.PcsChangeDevice();
            }
            else
            {
                List<Device> devices;
                if (AppAttributes.IsMonoConfigurator())
                {
                    devices = new List<Device> { new Device(_multiProjectDataFlow.GetCurrentGuid()) };
                }
                else
                {
                    devices = GetSelectedDevices();
                    if (devices == null || devices.Count == 0)
                        return;
                    string missingParameter;
                    if (!CheckIfOperationIsAllowed(OperationType.OP_FWUPD, devices, true, out missingParameter))
                        return;
                }
                ProtocolHelperMultiConfigurator.GetInstance().InitializeMultiDeviceInfo(devices, OperationType.OP_FWUPD, _deviceAttributes, (PlantDataFlowHelper)_multiProjectDataFlow);
                bool opExecuted;

                ProtocolHelperMultiConfigurator.GetInstance().UpdateFwWorkingMode(_guiMasterModule.GetGuiMasterForm(), out opExecuted);
            }
        }

        internal void DownloadConfiguration()
        {
            Mouse.OverrideCursor = Cursors.Wait;
            try
            {
                // Multi configurators check the selected devices in three passes, for project,
                // plant and multi-project errors; the first device with errors shows the same
                // message and stops the download. Other types require the whole group to be valid.
                if (AppAttributes.ApplicationType == AppType.MultiConfigurator)
                {
                    List<Guid> guids = GetSelectedDeviceGuids();
                    foreach (Guid guid in guids)
                    {
                        if (_projectValidityGroup.HasDeviceProjectErrors(guid))
                        {
                            System.Windows.Forms.MessageBox.Show(Localize.GetString("message.downloadNotAllowedIfErrors"),
                                                                 AppAttributes.SoftwareFriendlyName,
                                                                 System.Windows.Forms.MessageBoxButtons.OK,
                                                                 System.Windows.Forms.MessageBoxIcon.Asterisk);
                            return;
                        }
                    }
                    foreach (Guid guid in guids)
                    {
                        if (_projectValidityGroup.HasDevicePlantErrors(guid))
                        {
                            System.Windows.Forms.MessageBox.Show(Localize.GetString("message.downloadNotAllowedIfErrors"),
                                                                 AppAttributes.SoftwareFriendlyName,
                                                                 System.Windows.Forms.MessageBoxButtons.OK,
                                                                 System.Windows.Forms.MessageBoxIcon.Asterisk);
                            return;
                        }
                    }
                    foreach (Guid guid in guids)
                    {
                        if (_projectValidityGroup.HasDeviceMultiProjectErrors(guid))
                        {
                            System.Windows.Forms.MessageBox.Show(Localize.GetString("message.downloadNotAllowedIfErrors"),
                                                                 AppAttributes.SoftwareFriendlyName,
                                                                 System.Windows.Forms.MessageBoxButtons.OK,
                                                                 System.Windows.Forms.MessageBoxIcon.Asterisk);
                            return;
                        }
                    }
                }
                else
                {
                    if (!_projectValidityGroup.IsValid())
                    {
                        System.Windows.Forms.MessageBox.Show(Localize.GetString("message.downloadNotAllowedIfErrors"),
                                                             AppAttributes.SoftwareFriendlyName,
                                                             System.Windows.Forms.MessageBoxButtons.OK,
                                                             System.Windows.Forms.MessageBoxIcon.Asterisk);
                        return;
                    }
                }
                // A custom download from a specific behavior replaces the standard one.
                if (SpecificBehaviorsManager.GetInstance().CustomDownload())
                    return;
                else
                {
                    List<Device> devices = GetSelectedDevices();
                    if (devices == null)
                        return;
                    // In a mono configurator with nothing selected, the current device is
                    // downloaded.
                    if (devices.Count == 0 && AppAttributes.ApplicationType == AppType.MonoConfigurator)
                        devices.Add(new Device(_multiProjectDataFlow.GetCurrentGuid()));
                    string missingParameter;
                    if (!CheckIfOperationIsAllowed(OperationType.OP_DOWNLOAD, devices, true, out missingParameter))
                        return;
                    // The temporary folder holds the extra files prepared for the devices and is
                    // deleted in finally, whether the download runs, fails or is not executed.
                    string defaultTempExportFolder = AppFolderManager.CreateMyTempFolderName();
                    try
                    {
                        BTUtil.CreateFolder(defaultTempExportFolder);
                        ProtocolHelperMultiConfigurator.GetInstance().SetupExtraForDownloadOperation(devices, (PlantDataFlowHelper)_multiProjectDataFlow, defaultTempExportFolder, out Dictionary<Guid, BTFileInfo> mhzFiles);
                        ProtocolHelperMultiConfigurator.GetInstance().InitializeMultiDeviceInfoForDownload(devices, mhzFiles, (PlantDataFlowHelper)_multiProjectDataFlow);
                        bool opExecuted;
                        ProtocolHelperMultiConfigurator.GetInstance().DownloadConfiguration(_guiMasterModule.GetGuiMasterForm(), out opExecuted);
                        if (opExecuted == false)
                            return;
                    }
                    finally
                    {
                        BTUtil.SafeDeleteDirectory(defaultTempExportFolder);
                    }
                }
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        internal void UploadConfiguration()
        {
            Window w = Window.GetWindow(_guiMasterModule.GetGuiMasterForm());
            // A custom upload from a specific behavior replaces the standard one.
            if (SpecificBehaviorsManager.GetInstance().CustomUpload())
                return;
            List<Device> devices;
            if (AppAttributes.IsMonoConfigurator())
            {
                devices = new List<Device> { new Device(_multiProjectDataFlow.GetCurrentGuid()) };
                // Before a mono upload, the user is offered a save only if the project is modified
                // and not saved; the answer does not stop the upload.
                if (_multiProjectDataFlow.IsCurrentProjectModified())
                {
                    if (!_multiProjectDataFlow.IsCurrentProjectSaved() && AskIfUserWantToSaveTheProject())
                        SaveProject(false, false);
                }
            }
            else
            {
                devices = GetSelectedDevices();
                if (devices == null || devices.Count == 0)
                    return;
                string missingParameter;
                if (!CheckIfOperationIsAllowed(OperationType.OP_UPLOAD, devices, true, out missingParameter))
                    return;
            }
            try
            {
                // A failure while preparing device information is shown with the device texts and
                // ErrorCodes, and the upload stops.
                ProtocolHelperMultiConfigurator.GetInstance().InitializeMultiDeviceInfo(devices, OperationType.OP_UPLOAD, _deviceAttributes, (PlantDataFlowHelper)_multiProjectDataFlow);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(null, ErrorManager.GetErrorMessage(ex, Localize.GetCurrentDeviceRM(), typeof(ErrorCodes)),
                                                     AppAttributes.SoftwareFriendlyName,
                                                     System.Windows.Forms.MessageBoxButtons.OK,
                                                     System.Windows.Forms.MessageBoxIcon.Error);
                return;
            }
            XmlDocument xmlDocProject;
            bool opExecuted = ProtocolHelperMultiConfigurator.GetInstance().UploadConfiguration(_guiMasterModule.GetGuiMasterForm(), (PlantDataFlowHelper)_multiProjectDataFlow, out xmlDocProject);
            // Only in a mono configurator does a completed upload replace the sdc's project with
            // the uploaded XML, leaving it unnamed and not saved.
            if (AppAttributes.IsMonoConfigurator())
            {
                if (opExecuted)
                {
                    CallSetProjectXmlOnGuiMaster(xmlDocProject, CalraVia.Core.CommonEnums.SetProjectXmlAction.ReplaceAll, null);
                    _multiProjectDataFlow.ResetFileName();
                    _multiProjectDataFlow.SetNotSavedProjectStatus();
                }
            }
        }

        internal void ExecuteUpdateCheck(bool appStartup)
        {
            // With automatic updates off, a manual check gets a not-available message and a
            // start-up check returns silently. A start-up check also respects the show-on-startup
            // setting from the ini file.
            if (!AppAttributes.AutomaticUpdateEnabled)
            {
                if (!appStartup)
                    WpfMessageBox.ShowDialog(_guiMasterModule.GetGuiMasterForm(),
                                             AppAttributes.SoftwareFriendlyName,
                                             Localize.GetString("err.notAvailableFunction"),
                                             TransparentBTWindowsIcon.Information,
                                             TransparentBTWindowsButton.OK);
                return;
            }
            if (appStartup && !IniHelper.GetShowUpdatesOnStartup())
                return;
            if (_updateChecker != null)
            {
                // The menu item stays disabled until CheckUpdatesProcessFinished enables it again.
                EnableCheckForUpdatesMenuItem(false);
                _updateChecker.CheckVersion(appStartup);
            }
        }

        private bool IsSwDownloadRunning()
        {
            if (_updateChecker == null)
                return false;
            return _updateChecker.IsDownloadRunning();
        }

        internal void StopSoftwareUpdateDownload()
        {
            // Stops the download only when one is running; without a checker nothing happens.
            if (IsSwDownloadRunning())
                _updateChecker.StopDownload();
        }

        internal void MhzImport()
        {
            bool dialogResponseIsCancel;
            // Cancel in the save dialog stops the import; the plant-creation flag and the wait
            // cursor are cleared in finally.
            if (AskIfUserWantToSaveThePlant())
            {
                bool dialogResponseIsNo;
                SavePlant(false, false, out dialogResponseIsCancel, out dialogResponseIsNo);
                if (dialogResponseIsCancel)
                    return;
            }
            try
            {
                _isCreatingPlant = true;
                Mouse.OverrideCursor = Cursors.Wait;
                bool isCancelled;
                bool isImportSuccessfull = _multiProjectDataFlow.ImportMhz(_guiMasterModule.GetGuiMasterForm(), out isCancelled);
                if (!isImportSuccessfull)
                    return;

                // A successful import rebuilds the components, without the device selector.
                PerformCommonInitTasks(false);
            }
            catch (Exception ex)
            {
                string message;
                // BTException messages are shown as they are; other errors get the localized
                // import error.
                if (ex is BTException)
                    message = (ex as BTException).Message;
                else
                    message = Localize.GetString("err.unableImportMhz");
                System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName,
                                                     System.Windows.Forms.MessageBoxButtons.OK,
                                                     System.Windows.Forms.MessageBoxIcon.Error);
            }
            finally
            {
                _isCreatingPlant = false;
                Mouse.OverrideCursor = null;
            }
        }

        internal void MhzImportAsynch()
        {
            bool dialogResponseIsCancel;
            if (AskIfUserWantToSaveThePlant())
            {
                bool dialogResponseIsNo;
                SavePlant(false, false, out dialogResponseIsCancel, out dialogResponseIsNo);
                if (dialogResponseIsCancel)
                    return;
            }
            // The plant manager's data is detached before the import starts, and MhzImported sets
            // it again on success. The GUI stays locked with a spinning indicator until
            // MhzImported runs.
            UnbindDataFromPlantManager3();
            bool isCancelled;
            bool isImportSuccessfull = _multiProjectDataFlow.ImportMhzAsynch( out isCancelled);
            if (!isImportSuccessfull)
                return;
            AppHelper.Controller.LockGUI(false);
            AppHelper.Controller.StartProgressBarWait(TimeConsumingTaskMode.Spinning, -1);
        }

        internal void MhzImported(bool opSuccessfullyCompleted, string opResult, bool opHasWarnings, Guid guid)
        {
            // Undoes the lock and indicator from MhzImportAsynch before any message is shown.
            AppHelper.Controller.UnlockGUI();
            AppHelper.Controller.StopProgressBarWait();
            if (opSuccessfullyCompleted)
            {
                if (opHasWarnings)
                {
                    string message = Localize.GetString("err.warningImportMhz");
                    System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                }
                // The previous current guid is reset before the imported guid becomes current and
                // the components are rebuilt.
                if (_multiProjectDataFlow.GetCurrentGuid() != Guid.Empty)
                    _multiProjectDataFlow.ResetCurrentGuid();
                _multiProjectDataFlow.SetCurrentGuid(guid);
                PerformCommonInitTasks(false);
            }
            else
            {
                string message = Localize.GetString("err.unableImportMhz");
                System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        internal void MhzExport()
        {
            try
            {
                // The plant-creation flag and wait cursor are held for the export as well and
                // cleared in finally.
                _isCreatingPlant = true;
                Mouse.OverrideCursor = Cursors.Wait;
                bool isCancelled;
                bool isExportSuccessfull = _multiProjectDataFlow.ExportMhz(AppAttributes.SoftwareFriendlyName, _guiMasterModule.GetGuiMasterForm(), out isCancelled);
                if (!isExportSuccessfull)
                    return;
            }
            catch (Exception ex)
            {
                string message;
                if (ex is BTException)
                    message = (ex as BTException).Message;
                else
                    message = Localize.GetString("err.unableExportMhz");
                System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName,
                                                     System.Windows.Forms.MessageBoxButtons.OK,
                                                     System.Windows.Forms.MessageBoxIcon.Error);
            }
            finally
            {
                _isCreatingPlant = false;
                Mouse.OverrideCursor = null;
            }
        }

        internal void MhzExportAsynch()
        {
            bool isCancelled;
            // On success the GUI stays locked with a spinning indicator until MhzExported runs.
            bool isExportSuccessfull = _multiProjectDataFlow.ExportMhzAsynch(AppAttributes.SoftwareFriendlyName, out isCancelled);
            if (!isExportSuccessfull)
                return;
            AppHelper.Controller.LockGUI(false);
            AppHelper.Controller.StartProgressBarWait(TimeConsumingTaskMode.Spinning, -1);
        }

        internal void MhzExported(bool opSuccessfullyCompleted, bool opHasWarnings, string opResult)
        {
            // Unlocks and stops the indicator first; warnings and failures then get localized
            // messages.
            AppHelper.Controller.UnlockGUI();
            AppHelper.Controller.StopProgressBarWait();
            if (opSuccessfullyCompleted)
            {
                if (opHasWarnings)
                {
                    string message = Localize.GetString("err.warningExportMhz");
                    System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                }
            }
            else
            {
                string message = Localize.GetString("err.unableExportMhz");
                System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        internal void RequestDeviceInfo()
        {
            List<Device> devices;
            // The mono configurator asks about its current device; the others ask about the
            // selection, which must be non-empty and allowed.
            if (AppAttributes.IsMonoConfigurator())
            {
                devices = new List<Device> { new Device(_multiProjectDataFlow.GetCurrentGuid()) };
            }
            else
            {
                devices = GetSelectedDevices();
                if (devices == null || devices.Count == 0)
                    return;
                string missingParameter;
                if (!CheckIfOperationIsAllowed(OperationType.OP_DEVINFO, devices, true, out missingParameter))
                    return;
            }
            ProtocolHelperMultiConfigurator.GetInstance().InitializeMultiDeviceInfo(devices, OperationType.OP_DEVINFO, _deviceAttributes, (PlantDataFlowHelper)_multiProjectDataFlow);
            bool opExecuted;
            ProtocolHelperMultiConfigurator.GetInstance().RequestDeviceInfos(_guiMasterModule.GetGuiMasterForm(), out opExecuted);
        }

        private static bool CheckIfOperationIsAllowed(OperationType operationType, List<Device> devices, bool showError, out string missingParameter)
        {
            // When the operation is not allowed and showError is set, an empty missingParameter is
            // replaced by the default message formatted with the operation type. That text is
            // shown and also returned through the out parameter.
            if (!ProtocolOperationChecks.CheckIfOperationIsAllowed(operationType, devices, out missingParameter))
            {
                if (showError)
                {
                    if (String.IsNullOrEmpty(missingParameter))
                        missingParameter = String.Format(Localize.GetString("protocolOperation.defaultMessage"), operationType);
                    ShowMessageBoxForOperationNotAllowed(missingParameter, operationType);
                }
                return false;
            }
            return true;
        }

        private static void ShowMessageBoxForOperationNotAllowed(string missingParameter, OperationType operationType)
        {
            string format = Localize.GetString("protocolOperation.missingParameter");
            // Placeholder {0} takes the missing parameter and {1} the operation type.
            string message = String.Format(format, missingParameter, operationType);
            System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName,
                                                 System.Windows.Forms.MessageBoxButtons.OK,
                                                 System.Windows.Forms.MessageBoxIcon.Warning);
        }
        #endregion

        /// <summary>
        /// This method updates the progress bar used by autoupdate check
        /// </summary>
        /// <param name="sender">The <see cref="HttpUpdateChecker"/> that raised the event.</param>
        /// <param name="progress">The progress value.</param>
        private void _updateChecker_DownloadProgressChanged(object sender, int progress)
        {
            if (_guiMasterModule == null)
                return;
            _guiMasterModule.ReportProgressBar(progress);
        }

        /// <summary>
        /// This method enables back the check for update menu item
        /// </summary>
        /// <param name="sender">The <see cref="HttpUpdateChecker"/> that raised the event.</param>
        /// <param name="e">Sent parameters</param>
        private void _updateChecker_CheckUpdatesProcessFinished(object sender, EventArgs e)
        {
            EnableCheckForUpdatesMenuItem(true);
        }

        /// <summary>
        /// This method shows the requested <see cref="MsgBoxResult"/>
        /// </summary>
        /// <param name="swName">The synthetic software name.</param>
        /// <param name="msgCode">The message code.</param>
        /// <param name="msg">The message.</param>
        /// <param name="msgBoxButtons">The message box buttons.</param>
        /// <param name="msgBoxIcon">The message box icon.</param>
        /// <returns>The user response.</returns>
        private MsgBoxResult _updateChecker_UserMessageRequested(string swName, CalraVia.UpdateChecker.MessageCode msgCode,
                                                                 string msg,
                                                                 CalraVia.UpdateChecker.MsgBoxButtons msgBoxButtons,
                                                                 CalraVia.UpdateChecker.MsgBoxIcon msgBoxIcon)
        {
            return
                UpdateCheckerHelper.TranspWindowsDiagRes_to_UpdateCheckerDiagRes(WPFBTMessageBox.ShowDialog(swName, msg,
                                                                                                            UpdateCheckerHelper.UpdateCheckerIcon_to_TranspWindowsIcon(msgBoxIcon),
                                                                                                            UpdateCheckerHelper.UpdateCheckerBtn_to_TranspWindowsBtn(msgBoxButtons)));
        }

        /// <summary>
        /// This method shows the requested message with a "Do not ask again" checkbox and saves user selection.
        /// </summary>
        /// <param name="swName">The synthetic software name.</param>
        /// <param name="msgCode">The message code.</param>
        /// <param name="msg">The message.</param>
        /// <param name="msgBoxButtons">The message box buttons.</param>
        /// <param name="msgBoxIcon">The message box icon.</param>
        /// <param name="checkText">The text to be shown next to the checkbox.</param>
        /// <param name="isChecked">if set to <c>true</c> the checkbox has been checked.</param>
        /// <returns>The user response.</returns>
        private MsgBoxResult _updateChecker_UserMessageWithCheckRequested(string swName, CalraVia.UpdateChecker.MessageCode msgCode, string msg,
                                                                          CalraVia.UpdateChecker.MsgBoxButtons msgBoxButtons,
                                                                          CalraVia.UpdateChecker.MsgBoxIcon msgBoxIcon, string checkText,
                                                                          out bool isChecked)
        {
            MsgBoxResult diagRes =
                    UpdateCheckerHelper.TranspWindowsDiagRes_to_UpdateCheckerDiagRes(
                    WPFBTMessageBox.ShowDialog(swName, msg, checkText, false,
                    UpdateCheckerHelper.UpdateCheckerIcon_to_TranspWindowsIcon(msgBoxIcon),
                    UpdateCheckerHelper.UpdateCheckerBtn_to_TranspWindowsBtn(msgBoxButtons), out isChecked));
            // The checkbox means do not ask again, so the stored show-on-startup flag is its
            // inverse; ExecuteUpdateCheck reads it at the next start-up.
            IniHelper.SetShowUpdatesOnStartup(!isChecked);
            return diagRes;
        }

        /// <summary>
        /// This method shows the message with a hyperlink and free text before and after hyperlink.
        /// </summary>
        /// <param name="msgCode">The message code.</param>
        /// <param name="closeOnLinkClick">if set to <c>true</c>, the dialog is closed when user clicks hyperlink.</param>
        /// <param name="caption">The caption of the message.</param>
        /// <param name="textBefore">The free text before hyperlink.</param>
        /// <param name="hyperlinkText">The hyperlink text.</param>
        /// <param name="hyperlinkUri">The uri of the hyperlink.</param>
        /// <param name="textAfterHl">The free text after hyperlink.</param>
        /// <param name="msgBoxButtons">The message box buttons.</param>
        /// <param name="msgBoxIcon">The message box icon.</param>
        /// <returns></returns>
        private MsgBoxResult _updateChecker_UserMessageWithHyperlinkRequested(CalraVia.UpdateChecker.MessageCode msgCode,
                                                                              bool closeOnLinkClick, string caption,
                                                                              string textBefore, string hyperlinkText,
                                                                              Uri hyperlinkUri, string textAfterHl,
                                                                              CalraVia.UpdateChecker.MsgBoxButtons msgBoxButtons,
                                                                              CalraVia.UpdateChecker.MsgBoxIcon msgBoxIcon)
        {
            return
                UpdateCheckerHelper.TranspWindowsDiagRes_to_UpdateCheckerDiagRes(WPFBTMessageBox.ShowDialogWithHyperlink(_guiMasterModule.GetGuiMasterForm(),
                    closeOnLinkClick, caption, textBefore, hyperlinkText, hyperlinkUri, textAfterHl, UpdateCheckerHelper.UpdateCheckerIcon_to_TranspWindowsIcon(msgBoxIcon),
                    UpdateCheckerHelper.UpdateCheckerBtn_to_TranspWindowsBtn(msgBoxButtons)));
        }

        private void EnableCheckForUpdatesMenuItem(bool enable)
        {
            // The update-check menu item has the key "checkUpdates".
            if (_guiMasterModule != null)
                _guiMasterModule.EnableMenuItems(new[] { "checkUpdates" }, enable);
        }

        /// <summary>
        /// Performs some operations after software download start
        /// </summary>
        /// <param name="sender">The <see cref="HttpUpdateChecker"/> that raised the event.</param>
        /// <param name="progress">The progress value.</param>
        private void _updateChecker_DownloadStarted(object sender, int progress)
        {
            if (_guiMasterModule == null)
                return;
            _guiMasterModule.StartProgressBarWait(progress);
        }

        /// <summary>
        /// Performs some operations after software download completed
        /// </summary>
        /// <param name="sender">The <see cref="HttpUpdateChecker"/> that raised the event.</param>
        /// <param name="e">Sent parameters</param>
        private void _updateChecker_DownloadCompleted(object sender, EventArgs e)
        {
            if (_guiMasterModule == null)
                return;
            _guiMasterModule.StopProgressBarWait();
        }

        /// <summary>
        /// This method starts the rotating bar of software update
        /// </summary>
        /// <param name="sender">The <see cref="HttpUpdateChecker"/> that raised the event.</param>
        /// <param name="e">Sent parameters</param>
        private void _updateChecker_CheckUpdateStarted(object sender, EventArgs e)
        {
            if (_guiMasterModule == null)
                return;
            _guiMasterModule.StartRotatingBar();
        }

        /// <summary>
        /// This method stops the rotating bar of software update
        /// </summary>
        /// <param name="sender">The <see cref="HttpUpdateChecker"/> that raised the event.</param>
        /// <param name="e">Sent parameters</param>
        private void _updateChecker_CheckUpdateCompleted(object sender, EventArgs e)
        {
            if (_guiMasterModule == null)
                return;
            _guiMasterModule.StopRotatingBar();
        }

        #region Private Specific Behavior Methods

        private void _currentSpecificBehavior_SpecificBehaviorEvent(SpecificBehavior sender, string eventKey, Dictionary<string, object> parameters, out object returnValue)
        {
            // Dispatches on eventKey; unknown keys do nothing and leave returnValue null. Any
            // exception, such as a missing parameter key or a wrong cast, is logged and swallowed,
            // and returnValue stays null unless a case set it before the failure.
            returnValue = null;
            try
            {
                LogHelper.Log(String.Format("{0} event raised by {1}", eventKey, sender));
                switch (eventKey)
                {
                    case "GetDataForControl":
                        returnValue = GetDataForDevice(parameters["RenderingMode"]);
                        break;
                    case "StartProgressBarWait":
                        // The defaults are a spinning indicator with maximum -1; WaitMode may
                        // arrive as the enum or as its int value.
                        TimeConsumingTaskMode waitMode = TimeConsumingTaskMode.Spinning;
                        int maxProgressValue = -1;
                        if (parameters.ContainsKey("WaitMode"))
                        {
                            if (parameters["WaitMode"] is TimeConsumingTaskMode)
                                waitMode = (TimeConsumingTaskMode)parameters["WaitMode"];
                            else if (parameters["WaitMode"] is int)
                                waitMode = (TimeConsumingTaskMode)(int)parameters["WaitMode"];
                        }
                        if (parameters.ContainsKey("MaxProgressValue"))
                        {
                            maxProgressValue = (int)parameters["MaxProgressValue"];
                        }
                        StartProgressBarWait(waitMode, maxProgressValue);
                        break;
                    case "StopProgressBarWait":
                        StopProgressBarWait();
                        break;
                    case "setInitLibrary":
                        // Ignored when the user has chosen the init library.
                        if (!AppAttributes.IsInitLibraryUserSelected)
                        {
                            int initLibrary = (int)parameters["initLibrary"];
                            AppAttributes.InitLibrary = initLibrary;
                        }
                        break;
                    case "enableMenuItems":
                        List<string> menuItemKeysEnabled = ((parameters["menuItemKeys"]) as List<string>);
                        bool enabled = (bool)parameters["enabled"];
                        EnableMenuItems(menuItemKeysEnabled, enabled);
                        break;
                    case "SetSelectedTabOnMenu":
                        string tabName = (string)parameters["SetSelectedTabOnMenuParTabName"];
                        SetSelectedTabOnMenu(tabName);
                        break;
                    case "showMenuItems":
                        List<string> menuItemKeysShow = ((parameters["menuItemKeys"]) as List<string>);
                        bool show = (bool)parameters["show"];
                        ShowMenuItems(menuItemKeysShow, show);
                        break;
                    case "startMonitoring":
                        StartMonitoring(false);
                        break;
                    case "stopMonitoring":
                        StopMonitoring(false);
                        break;
                    case "closeSession":
                        ProtocolHelperMultiConfigurator.GetInstance().CloseSession();
                        break;
                    case "StopPolling":
                        SdcStopComponents();
                        break;
                    case "ShowMessage":
                        System.Windows.Forms.MessageBoxIcon icon = System.Windows.Forms.MessageBoxIcon.None;
                        System.Windows.Forms.MessageBoxButtons buttons = System.Windows.Forms.MessageBoxButtons.OK;
                        if (parameters.ContainsKey("Icon"))
                        {
                            // Icon codes: 1 Error, 2 Information, 3 Warning, 4 Question, anything
                            // else none. Button codes: 1 OK, 2 OKCancel, 3 YesNo, anything else
                            // OK.
                            switch ((int)parameters["Icon"])
                            {
                                case  1: icon = System.Windows.Forms.MessageBoxIcon.Error; break;
                                case  2: icon = System.Windows.Forms.MessageBoxIcon.Information ; break;
                                case  3: icon = System.Windows.Forms.MessageBoxIcon.Warning ; break;
                                case  4: icon = System.Windows.Forms.MessageBoxIcon.Question ; break;
                            }
                        }
                        if (parameters.ContainsKey("Buttons"))
                        {
                            switch ((int)parameters["Buttons"])
                            {
                                case  1: buttons = System.Windows.Forms.MessageBoxButtons.OK; break;
                                case  2: buttons = System.Windows.Forms.MessageBoxButtons.OKCancel; break;
                                case  3: buttons = System.Windows.Forms.MessageBoxButtons.YesNo; break;
                            }
                        }
                        string message = (string)parameters["Message"];
                        // With Localize true, Message is a resource key rather than text.
                        if (parameters.ContainsKey("Localize") && (bool)parameters["Localize"])
                        {
                            message = Localize.GetString(message);
                        }
                        System.Windows.Forms.DialogResult result = System.Windows.Forms.MessageBox.Show(message, AppAttributes.SoftwareFriendlyName, buttons, icon);
                        // OK or Yes returns true; every other answer returns false.
                        if (result == System.Windows.Forms.DialogResult.OK || result == System.Windows.Forms.DialogResult.Yes)
                        {
                            returnValue = true;
                        }
                        else
                        {
                            returnValue = false;
                        }
                        break;

                    case "CloseApplication":
                        CloseApplication();
                        break;
                    case "RetrieveWritableParameters":
                        returnValue = CallRetrieveWritableParametersMethodOnSdc();
                        break;
                    case "WriteWriteableParameters":
                        WriteWriteableParameters((Hashtable)parameters["Ht"]);
                        break;
                    case "GetWriteableParameters":
                        GetWriteableParameters();
                        break;
                    case "LockGui":
                        bool isCursorHourGlass = false;
                        // LockGui also accepts null parameters, which leave isCursorHourGlass
                        // false.
                        if (parameters != null && parameters.ContainsKey("IsCursorHourGlass"))
                        {
                            isCursorHourGlass = (bool)parameters["IsCursorHourGlass"];
                        }
                        LockGUI(isCursorHourGlass);
                        break;
                    case "UnlockGui":
                        UnlockGUI();
                        break;
                    case "ResetStyle":
                        ResetSDCComponentsStyles();
                        break;
                    case "StopUpdatedOnSdc":
                        CallStopUpdatesMethodOnSdc();
                        break;
                }
            }
            catch
            {
                LogHelper.Log(String.Format("unable to manage the event {0}", eventKey));
            }
        }

        private void ProtocolHelperMultiConfigurator_ProtocolEventRaised(string id, Dictionary<string, object> pars)
        {
            // Null, empty and unknown ids are ignored.
            if (String.IsNullOrEmpty(id))
                return;
            switch (id)
            {
                case "ParametersUpdatedEvent":
                    // Pars must be a ParametersTree and ParameterTypes a ConvertionParameterTypes;
                    // the tree goes to the sdc as the Hashtable built by ToKeyParametersHashtable.
                    ParametersTree parameters = pars["Pars"] as ParametersTree;
                    ConvertionParameterTypes pt = (ConvertionParameterTypes)pars["ParameterTypes"];
                    CallUpdateValuesOnSdc(parameters.ToKeyParametersHashtable(), pt);
                    break;
                case "ErrorDataCycle":
                    LogHelper.Log("ErrorDataCycle event raised by ProtocolManager");
                    // The message box appears only when the event carries an ErrorMessage;
                    // specific behaviors are told either way.
                    if (pars.ContainsKey("ErrorMessage"))
                        System.Windows.Forms.MessageBox.Show((string)pars["ErrorMessage"], AppAttributes.SoftwareFriendlyName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    SpecificBehaviorsManager.GetInstance().ErrorDataCycleEventRaised();
                    break;
            }
        }

        private void VisibleNodesManagerVisibleNodesModified(List<GenericTreeItem> visibleNodes)
        {
            SetNodesVisibilityOnSdc(visibleNodes);
        }

        internal List<CalraVia.Localizer.Manager.LocalizerDatabaseManager.LanguageProperties> GetPossibleLangsForDevice()
        {
            // Uses the data flow's current device attributes.
            return LocalizerDbManager.GetInstance().GetPossibleLangsForDevice(_multiProjectDataFlow.CurrentDeviceAttribute);
        }
        #endregion //Private Specific Behavior Methods

        /// <summary>
        /// PcsChangeDevice
        /// </summary>
        internal enPcsChangeDevice PcsChangeDevice()
        {
            // Returns noError on success, NullcurrentSpecificBehavior without a behavior,
            // UserActionCancel when the GUI operation is declined and GenericError on any
            // exception. Uses the first registered device, whose protocol information must be
            // ModbusProtocolInfos, and _deviceAttributes, which only mono and nothing-panel
            // start-up set.
            enPcsChangeDevice ret = enPcsChangeDevice.noError;
            Mouse.OverrideCursor = Cursors.Wait;
            try
            {
                object o;
                if (_currentSpecificBehavior == null)
                {
                    LogHelper.Log("[ChangeDevice] Specific behavior not found");
                    return enPcsChangeDevice.NullcurrentSpecificBehavior;
                }
                // The behavior hears that a device change is starting before the protocol is
                // prepared for the keyOConfig operation.
                _currentSpecificBehavior.IncomingCallHandler("PcsChangeDeviceCalling", null, out o);
                ProtocolHelperMultiConfigurator.GetInstance().InitializeMultiDeviceInfo(OperationType.OP_KEYOCONFIG, AppAttributes.FirstDeviceAttributes);
                // The configuration file path is the protocol information's ConfFilePath under the
                // application data folder.
                string xmlConfFilePath = Path.Combine(AppFolderManager.AppDataFolder, ((ModbusProtocolInfos)AppAttributes.FirstDeviceAttributes.ProtocolInformations).ConfFilePath);

                // When the GUI operation returns false, the session is closed, the behavior is
                // told, and UserActionCancel is returned.
                if (!ProtocolHelperMultiConfigurator.GetInstance().ExecGuiOperation(_guiMasterModule.GetGuiMasterForm(), xmlConfFilePath))
                {
                    ProtocolHelperMultiConfigurator.GetInstance().CloseSession();
                    _currentSpecificBehavior.IncomingCallHandler("WorkingSessionClosed", null, out o);
                    return enPcsChangeDevice.UserActionCancel;
                }

                // The first operation of the first device carries, in its first entity's infos,
                // the readable parameters at index 0, the writable ones at 1 and the curves
                // presence at 2. The behavior converts them into GUIMasterData in the current
                // language.
                var param = ProtocolHelperMultiConfigurator.GetInstance().MultiDeviceInfo.DeviceInfos[0].Operations[0] as EntitiesBasedOperationInfo;
                List<object> parameters = param.Entities[0].Infos;
                _currentSpecificBehavior.IncomingCallHandler("convertParameterTreeToGMData", new Dictionary<string, object>()
                                                                                      {
                                                                                          {"readablePars", parameters[0]},
                                                                                          {"writeablePars", parameters[1]}, 
                                                                                          {"curvesPresence", parameters[2]}, 
                                                                                          {"language", AppAttributes.Language},
                                                                                          {"disabledfrw", AppAttributes.ForceDisabledUpdFRW}
                                                                                      }, out o);

                GUIMasterData gmd = o as GUIMasterData;

                // The generated data is saved as the device's sdc file, and the sdc module is
                // rebuilt from it before being shown at its first step.
                gmd.Save(_deviceAttributes.DeviceFolder, _deviceAttributes.SdcXmlFileName);
                CreateAndInitSdcModule(_deviceAttributes.DeviceFolder, _deviceAttributes.SdcXmlFileName);

                SetGuiMasterDeviceAttributes(_deviceAttributes);
                ShowSdc();
                GoToFirstSdcStep();
                _currentSpecificBehavior.IncomingCallHandler("deviceSelected", null, out o);
                // Readable parameters that are a ParametersTree also set the visible nodes and
                // fill the sdc with their read values.
                if (parameters[0] is ParametersTree)
                {
                    ParametersTree parset = parameters[0] as ParametersTree;
                    if (parset != null)
                    {
                        VisibleNodesManager.GetInstance().SetVisibleNodes(parset.NodesTreeWithCategoriesAndParameters);
                        CallUpdateValuesOnSdc(parset.ToKeyParametersHashtable(), ConvertionParameterTypes.ParRead);
                    }
                }
            }
            catch (Exception exc)
            {
                // Every exception is logged and gives GenericError; a BTException also goes to the
                // specific behaviors.
                ret = enPcsChangeDevice.GenericError;
                LogHelper.LogException(exc, "[AppController][PcsChangeDevice]");
                if (exc is BTException)
                {
                    BTException btExc = (exc as BTException);
                    SpecificBehaviorsManager.GetInstance().ExceptionRaised(btExc);
                }
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
            return ret;
        }

        /// <summary>
        /// PcsEnabledUpdFrw
        /// </summary>
        internal void PcsEnabledUpdFrw()
        {
            Mouse.OverrideCursor = Cursors.Wait;
            try
            {
                object o;
                // Passes ForceDisabledUpdFRW to the behavior; exceptions other than BTException
                // are dropped without a message.
                _currentSpecificBehavior.IncomingCallHandler("setonlyupdfrw", new Dictionary<string, object>()
                                                                       {
                                                                           {"disabledfrw", AppAttributes.ForceDisabledUpdFRW}
                                                                       }, out o);
            }
            catch (Exception exc)
            {
                if (exc is BTException)
                {
                    BTException btExc = (exc as BTException);
                    SpecificBehaviorsManager.GetInstance().ExceptionRaised(btExc);
                }
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        /// <summary>
        /// PcsChangeLogin
        /// </summary>
        internal void PcsChangeLogin()
        {
            try
            {
                // Any exception from the login change is swallowed.
                SpecificBehaviorsManager.GetInstance().ChangeLoginUser();
            }
            catch (Exception)
            {
            }
        }

        internal void StartMonitoring(bool manualStart)
        {
            try
            {
                // The menu stays locked while monitoring starts and is unlocked in finally. The
                // sdc starts its updates after the protocol operation, and the behavior hears of
                // it only for a manual start. A BTException goes to the behaviors; other errors
                // are shown in a message box.
                LockMenuGUI();
                ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_START_MONITORING);
                CallStartUpdatesMethodOnSdc();
                if (manualStart && _currentSpecificBehavior != null)
                {
                    object o;
                    _currentSpecificBehavior.IncomingCallHandler("monitoringStarted", null, out o);
                }
            }
            catch (Exception ex)
            {
                LogHelper.LogException(ex, "[AppController][StartMonitoring]");
                if (ex is BTException)
                    SpecificBehaviorsManager.GetInstance().ExceptionRaised((ex as BTException));
                else
                    WpfMessageBox.ShowDialog(_guiMasterModule.GetGuiMasterForm(), AppAttributes.SoftwareFriendlyName, ex.Message, TransparentBTWindowsIcon.Error, TransparentBTWindowsButton.OK);
            }
            finally
            {
                UnlockMenuGUI();
            }
        }

        internal void StopMonitoring(bool manualStop)
        {
             // The protocol stops monitoring before the sdc stops its updates. The behavior is
             // told only for a manual stop, and exceptions reach the caller.
             ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_STOP_MONITORING);
             CallStopUpdatesMethodOnSdc();
            if (manualStop && _currentSpecificBehavior != null)
            {
                object o;
                _currentSpecificBehavior.IncomingCallHandler("monitoringStopped", null, out o);
            }
        }

        #region Private Methods

        /// <summary>
        /// SdcStopComponents
        /// </summary>
        private void SdcStopComponents()
        {
            // Reached through the "StopPolling" behavior event.
            if (_guiMasterModule != null)
                _guiMasterModule.CallGMCMethod("sdc", "StopComponents", null);
        }

        /// <summary>
        /// ActivateLogging
        /// </summary>
        /// <param name="isActive">isActive</param>
        internal void ActivateLogging(bool isActive)
        {
            object par = isActive;
            // The flag is boxed and passed by reference to the protocol, and local logging is then
            // set to LogStandard or LogDisattivo to match.
            ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_ACTIVATE_LOGGING, ref par);
            LogManager.SetLogLevel(isActive == true ? LogManager.logLevel.LogStandard : LogManager.logLevel.LogDisattivo);
        }

        /// <summary>
        /// PrintParametersToFile
        /// </summary>
        internal void PrintParametersToFile()
        {
            object par = null;
            // A null Login counts as 0. Any login other than 0 or 1 makes the print include force
            // information, so login 2 sets addForceInfo.
            int login = 0;
            bool addForceInfo = false;
            if (AppAttributes.Login != null)
                login = (AppAttributes.Login.Value);
            if ( login != 0 && login != 1)
            {
                addForceInfo = true;
            }
            ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_PRINT_PARAMETERS, ref par, addForceInfo);

            // The operation returns the output file name in par; a message appears only for a
            // non-empty string.
            if (par is string)
            {
                string filename = par as string;
                if (!string.IsNullOrEmpty(filename))
                {
                    WpfMessageBox.ShowDialog(_guiMasterModule.GetGuiMasterForm(),
                                            AppAttributes.SoftwareFriendlyName,
                                            Localize.GetString("messages.fileExportedTo", filename),
                                            TransparentBTWindowsIcon.Information,
                                            TransparentBTWindowsButton.OK);
                }
            }
        }

        internal bool SetFavorite(object ListParam)
        {
            return true;
        }

        internal void ExecuteTests()
        {
            // Requires the first device info to be an EvolutedDevice. Each available test is
            // treated as a ModbusTest, and its name, description, parameter descriptions and
            // admitted-value descriptions are replaced with texts looked up by their IDS keys
            // before the test form opens.
            if (ProtocolHelperMultiConfigurator.GetInstance().MultiDeviceInfo.DeviceInfos[0] is EvolutedDevice)
            {
                EvolutedDevice eDevice = ProtocolHelperMultiConfigurator.GetInstance().MultiDeviceInfo.DeviceInfos[0] as EvolutedDevice;
                if (eDevice != null)
                {
                    CalraVia.Core.Tests.Tests tests = new CalraVia.Core.Tests.Tests();
                    ModbusTest current;
                    foreach (CalraVia.Core.Tests.DeviceTest t in eDevice.AvailableTests)
                    {
                        current = t as ModbusTest;
                        current.Name = Localize.GetString(current.Name_IDS.ToString());
                        current.Description = Localize.GetString(current.Description_IDS.ToString());
                        foreach (CalraVia.Core.Tests.TestParameter par in current.ParameterList)
                        {
                            par.Description = Localize.GetString(par.Description_IDS.ToString());
                            foreach (Calravia.ModBusLibrary.cItemList item in par.AdmittedVal.CollectionValue)
                            {
                                item.Description = Localize.GetString(item.Description_IDS.ToString());
                            }
                        }
                        tests.AddTest(current);
                    }

                    using (CalraVia.GUI.CommonComponents.Tests.TestForm tForm = new CalraVia.GUI.CommonComponents.Tests.TestForm(tests, ThemeHelper.ThemeParser, AppAttributes.SoftwareFriendlyName, LogManager.MyLogger,
                        AppAttributes.Language))
                    {
                        // The form requests each run through TestExecutionRequested, which
                        // tForm_TestExecutionRequested handles.
                        tForm.TestExecutionRequested += tForm_TestExecutionRequested;
                        tForm.ShowDialog();
                    }
                }
            }
        }

        internal void NodesVisibilitySelection()
        {
            CalraVia.Core.Resources.TxtResourceManager deviceRM = Localize.GetCurrentDeviceRM();
            // The selector opens with the current visible nodes; Cancel leaves them unchanged.
            TreeParamSelector tpSelector = new TreeParamSelector(AppAttributes.Language, Localize.CommonResManager.TextID, deviceRM);
            tpSelector.Theme = ThemeHelper.ThemeParser;
            tpSelector.UICulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
            tpSelector.SetData(VisibleNodesManager.GetInstance().GetVisibleNodes());
            tpSelector.ShowDialog();
            if (tpSelector.DialogResult == System.Windows.Forms.DialogResult.Cancel)
                return;
            // The chosen nodes are stored and then sent to the device with
            // OP_BM_SET_VISIBLE_NODES.
            VisibleNodesManager.GetInstance().SetVisibleNodes(tpSelector.GetData());
            List<GenericTreeItem> arg = VisibleNodesManager.GetInstance().GetVisibleNodes();
            object par = (object)arg;
            object b = false;
            ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos.OperationType.OP_BM_SET_VISIBLE_NODES, ref b, par);
        }

        private void SetFavorite()
        {
        }

        private bool tForm_TestExecutionRequested(CalraVia.Core.Tests.Test test, out BTException raisedException)
        {
            // A null result, which ExecuteTest returns when the run threw, is reported as false.
            bool? ret = ExecuteTest(test, out raisedException);
            if (ret == null)
                return false;
            return (bool)ret;
        }

        private static bool? ExecuteTest(CalraVia.Core.Tests.Test test, out BTException raisedException)
        {
            // The operation writes its outcome into obj, which must be a bool. On an exception
            // null is returned: a BTException is also passed out and reported to the behaviors,
            // while any other exception leaves raisedException null.
            object obj = null;
            raisedException = null;
            try
            {
                ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_TEST, ref obj, test);
                return (bool)obj;
            }
            catch (Exception exc)
            {
                if (exc is BTException)
                {
                    raisedException = (exc as BTException);
                    SpecificBehaviorsManager.GetInstance().ExceptionRaised(raisedException);
                }
                return null;
            }
        }

        #endregion //Private Methods

        #region Specific Behavior Methods
        internal void RaiseApplicationStartedToSpecificBehavior()
        {
            // Without a behavior nothing is sent.
            if (_currentSpecificBehavior == null)
                return;
            object o;
            _currentSpecificBehavior.IncomingCallHandler("applicationLaunched", null, out o);
        }

        internal object GetDataForDevice(object renderingMode)
        {
            try
            {
                // The rendering mode is passed to the data operation. On failure null is returned,
                // and a BTException is reported as a curve error.
                object result = null;
                ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_GET_DATA_FOR_CONTROLS, ref result, renderingMode);
                return result;
            }
            catch (Exception exc)
            {
                if (exc is BTException)
                {
                    BTException btExc = (exc as BTException);
                    SpecificBehaviorsManager.GetInstance().ErrorInCurveRaised(btExc);
                }
                return null;
            }
        }

        internal void NotifyStepChangedToSpecificBehavior(int? oldStepIndex, int? oldStepId, int newStepIndex, int newStepId)
        {
            // Sends the new and old step index and id; the old values are nullable.
            if (_currentSpecificBehavior != null)
            {
                object returnValue = null;
                _currentSpecificBehavior.IncomingCallHandler("stepChanged", new Dictionary<string, object>()
                                                                                {
                                                                                    {"newId", newStepId},
                                                                                    {"oldId", oldStepId},
                                                                                    {"newIndex", newStepIndex},
                                                                                    {"oldIndex", oldStepIndex}
                                                                                }, out returnValue);
            }
        }

        internal void NotifyComponentStartedOrStoppedToSpecificBehavior(string idEvent)
        {
            if (_currentSpecificBehavior != null)
            {
                object returnValue = null;
                _currentSpecificBehavior.IncomingCallHandler("componentStartedOrStopped", new Dictionary<string, object>()
                                                                                {
                                                                                    {"componentStartedOrStoppedIdEvent", idEvent},
                                                                                }, out returnValue);
            }
        }

        internal Hashtable CallRetrieveWritableParametersMethodOnSdc()
        {
            object parameterTobeWritten;
            // A result that is not a Hashtable gives null.
            _guiMasterModule.CallGMCMethod("sdc", "retrieveWritableParameters", null, out parameterTobeWritten);
            return parameterTobeWritten as Hashtable;
        }

        internal void WriteWriteableParameters(Hashtable values)
        {
            object result = null;
            ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_BM_SET_PARAMETERS, ref result, values);
        }

        internal void GetWriteableParameters()
        {
            // Starts OP_BM_GET_PARAMETERS without any parameters.
            ProtocolHelperMultiConfigurator.GetInstance().ExecBackgroundOperation(OperationType.OP_BM_GET_PARAMETERS);
        }
        #endregion //Specific Behavior Methods

        /// <summary>
        /// Result codes of PcsChangeDevice: zero for success and a negative value for each failure.
        /// </summary>
        internal enum enPcsChangeDevice
        {
            noError = 0,
            NullcurrentSpecificBehavior = -1,
            UserActionCancel = -2,
            GenericError = -100,
        }

        internal bool CheckIfDevicesAreManaged(List<string> deviceCodes)
        {
            // True for an empty list; false as soon as one code is missing from the catalogue's
            // managed codes.
            List<string> managedDevices = DevicesFromCatalogue.GetInstance().GetManagedDevicesCodes();
            foreach (string code in deviceCodes)
            {
                if (!managedDevices.Contains(code))
                    return false;
            }
            return true;
        }

    }
}
