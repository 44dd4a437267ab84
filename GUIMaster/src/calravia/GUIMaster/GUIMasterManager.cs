/*
 * Hosts a GUI built from an XML configuration. The constructor loads that configuration into a
 * GUIMasterComponentManager. Init then checks that the modules required by the application type
 * are configured, creates the start-up components through reflection and wires up events. Requests
 * from the shared AppHelper.Controller are relayed through matching public events so the host
 * application can act on them, and GMC events from the component manager are relayed the same way
 * with a status result. In the other direction, most public methods forward straight to
 * AppHelper.Controller, AppHelper.AppMainForm or the component manager, addressing components by
 * key. Components such as sdc, BackOffice and Babelshark are built later by the Create methods,
 * and Dispose removes the subscriptions made on the controller and the component manager.
 */
namespace calravia.GUIMaster
{
	#region USING DIRECTIVES

	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.IO;
	using System.Windows.Controls;
	using System.Windows.Forms.Integration;
	using System.Xml;

	using CyneVex;
	using CalraVia.Core;
	using CalraVia.Core.Exceptions;
	using CalraVia.Core.ParametersManagement;
	using CalraVia.Core.Resources;
	using CalraVia.Core.Utils;
	using CalraVia.GUI.Template.v2;
	using calravia.GUIMaster.Managers;
	using CalraVia.GUIMaster.Model;
	using calravia.GUIMaster.Utilities;
	using CalraVia.GUIMasterCommon;
	using CalraVia.GUIMasterCommon.Reflection;
	using CalraVia.GUIMasterComponent;
	using CalraVia.GUIMasterComponent.Interfaces;
	using CalraVia.PlantDatabaseManager;
	using CalraVia.SdcComponent.Interfaces;

	
	using WpfMessageBox = System.Windows.MessageBox;
	using WpfMessageBoxButton = System.Windows.MessageBoxButton;
	using WpfMessageBoxImage = System.Windows.MessageBoxImage;
	using CalraVia.GUI.CommonComponents.Misc;

	using Localizer = calravia.GUIMaster.Localization.Localizer;
	using GUIMasterCommon = CalraVia.GUIMasterCommon;
	
	#endregion USING DIRECTIVES

    #region ENUMERATIONS

    #endregion ENUMERATIONS

    /// <summary>
    /// Instances sit between the host application and the GUI. The host subscribes to the public
    /// events below and calls the public methods, while the instance works with the component
    /// manager it builds and with the static AppHelper main form and controller.
    /// </summary>
    public class GUIMasterManager : IGUIMasterModule
    {
        #region INNER CLASSES



        #endregion INNER CLASSES

        #region DELEGATES

        #endregion DELEGATES

        #region EVENTS

        /// <summary>
        /// Component status changed event.
        /// </summary>
        public event CmpStatusChangedHandler CmpStatusChanged;

        /// <summary>
        /// Gmc raised event.
        /// </summary>
        public event GMCEventHandler GMCEventRaised;

		/// <summary>
		/// Event to download Configuration Sw
		/// </summary>
		public event GUICommandEventHandler DownloadConfigSwRequested;

		/// <summary>
		/// Event to Launch Configuration Sw
		/// </summary>
		public event GUICommandEventHandler LaunchConfigSwRequested;

		/// <summary>
		/// Event to execute a VC3 core operation
		/// </summary>
		public event VC3CoreExecuteRequiredEventHandler VC3CoreExecuteRequired;
		
		/// <summary>
		/// Event to check the installation of a software
		/// </summary>
		public event CheckSwInstallationEventHandler CheckSwInstallationRequired;
		
		/// <summary>
		/// Gmc error event raised
		/// </summary>
        public event GMCErrorEventHandler GMCErrorEventRaised;

        /// <summary>
        /// Gmc time consuming task started event raised.
        /// </summary>
        public event GMCTimeConsumingTaskStartedEventHandler GMCTimeConsumingTaskStartedEventRaised;

        /// <summary>
        /// Gmc time consuming task ended event raised.
        /// </summary>
        public event GMCTimeConsumingTaskEndedEventHandler GMCTimeConsumingTaskEndedEventRaised;

        /// <summary>
        /// Gmc time consuming task progress raised
        /// </summary>
        public event GMCTimeConsumingTaskProgressReportedEventHandler GMCTimeConsumingTaskProgressReportedEventRaised;
        
        /// <summary>
        /// status bar error event handler
        /// </summary>
        public event ErrorCollectedEventHandler ErrorCollected;

        /// <summary>
        /// gui closed event handler
        /// </summary>
        public event GUIClosedEventHandler GUIClosed;

        /// <summary>
        /// language changed event handler
        /// </summary>
        public event GUILanguageChangedEventHandler GUILanguageChanged;

        /// <summary>
        /// New project requested event handler
        /// </summary>
        public event GUICommandEventHandler NewProjectRequested;

        /// <summary>
        /// Save requested event handler.
        /// </summary>
        public event GUICommandEventHandler SaveProjectRequested;

        /// <summary>
        /// Open requested event handler
        /// </summary>
        public event GUICommandEventHandler OpenProjectRequested;

        /// <summary>
        /// App info requested event handler
        /// </summary>
        public event GUICommandEventHandler AppInfoRequested;


        /// <summary>
        /// show the supported versions req event handler
        /// </summary>
        public event GUICommandEventHandler ShowSupportedVersionsRequested;

        ///<summary>
        /// Upnp upload event handler.
        ///</summary>
        public event GUICommandEventHandler UploadRequested;

        /// <summary>
        /// Raised when the controller asks for a download; the relay passes this manager, not the
        /// controller, as sender.
        /// </summary>
        public event GUICommandEventHandler DownloadRequested;

        /// <summary>
        /// Raised when the controller asks for a firmware update; the relay passes this manager as
        /// sender.
        /// </summary>
        public event GUICommandEventHandler UpdateFirmwareRequested;

        /// <summary>
        /// Raised when the controller asks for device information; the relay passes this manager as
        /// sender.
        /// </summary>
        public event GUICommandEventHandler DeviceInfoRequested;

		/// <summary>
		/// Import objects from *.bco file event.
		/// </summary>
        public event GUICommandEventHandler ImportRequested;

		/// <summary>
		/// Print to file event.
		/// </summary>
        public event GUICommandEventHandler PrintToFileRequested;

		/// <summary>
		/// Begin monitoring event.
		/// </summary>
        public event GUICommandEventHandler BeginMonitoringRequested;

		/// <summary>
		/// Stop monitoring event.
		/// </summary>
        public event GUICommandEventHandler StopMonitoringRequested;

		/// <summary>
		/// Change device event.
		/// </summary>
		public event GUICommandEventHandler ChangeDeviceRequested;

        /// <summary>
        /// nodes visibility changed event.
        /// </summary>
        [Obsolete("use NodesVisibilitySelectionRequested")]
        public event GUIModBasNodesVisibilityEventHandler ModBasNodesVisibilityChanged;

        /// <summary>
        /// nodes visibility selection request event.
        /// </summary>        
        public event GUICommandEventHandler NodesVisibilitySelectionRequested;

		/// <summary>
		/// Language changing request.
		/// </summary>
		[Obsolete]
        public event GUIAskUserEventHandler ConfirmLanguageChangedRequested;

		/// <summary>
		/// Csv export request event.
		/// </summary>
		public event GUICommandEventHandler CSVExportRequested;

		/// <summary>
		/// Test selection and run selected event.
		/// </summary>
        public event GUICommandEventHandler TestSelectionAndRunSelected;

		/// <summary>
		/// Activate logging event
		/// </summary>
        public event GUICommandEventHandler ActivateLoggingRequested;

		/// <summary>
		/// InitialMenu event
		/// </summary>
        public event GUICommandEventHandler InitialMenuMatricialRequested;

		/// <summary>
		/// PlantManager new plant requested.
		/// </summary>
        public event GUICommandEventHandler NewPlantRequested;

		/// <summary>
		/// PlantManager open plant requested.
		/// </summary>
        public event GUICommandEventHandler OpenPlantRequested;

		/// <summary>
		/// PlantManager save plant requested.
		/// </summary>
        public event GUICommandEventHandler SavePlantRequested;

		/// <summary>
		/// PlantManager configure device requested.
		/// </summary>
        public event GUICommandEventHandler ConfigureDeviceRequested;

		/// <summary>
		/// Event to abort the execution of progress Task
		/// </summary>
		public event GUICommandEventHandler AbortRequested;

		/// <summary>
		/// Add device requested.
		/// </summary>
		[Obsolete]
        public event GUICommandEventHandler AddDeviceRequested;

		/// <summary>
		/// Remove device requested.
		/// </summary>
        public event GUICommandEventHandler RemoveDeviceRequested;

		/// <summary>
		/// Export device requested.
		/// </summary>
        public event GUICommandEventHandler ExportDeviceRequested;

		/// <summary>
		/// Import device requested.
		/// </summary>
        public event GUICommandEventHandler ImportDeviceRequested;

		/// <summary>
		/// Raised on a copy request from the controller; the relay keeps the controller's original
		/// sender.
		/// </summary>
		public event GUICommandEventHandler CopyRequested;

		/// <summary>
		/// Raised on a paste request from the controller; the relay keeps the controller's original
		/// sender.
		/// </summary>
		public event GUICommandEventHandler PasteRequested;

		/// <summary>
		/// CheckDevice event: mainly for SDSHW plants.
		/// </summary>
        public event CheckDevicesEventHandler CheckDevicesRequested;

        /// <summary>
        /// Add device requested.
        /// </summary>
        public event GUICommandEventHandler AddDevicesRequested;	

		/// <summary>
		/// Show the back office tab
		/// </summary>
        public event GUICommandEventHandler ShowBackOfficeRequested;

		/// <summary>
		/// Show the babelshark tab
		/// </summary>
		public event GUICommandEventHandler ShowbabelsharkRequested;

		/// <summary>
		/// Hide the back office tab
		/// </summary>
        public event GUICommandEventHandler HideBackOfficeRequested;

		/// <summary>
		/// Event to check the software updates
		/// </summary>
        public event GUICommandEventHandler CheckUpdatesRequested;

		/// <summary>
		/// Import link data from *.csv file event.
		/// </summary>
        public event GUICommandEventHandler MhzImportRequested;

		/// <summary>
		/// Import state relations from *.xml file event.
		/// </summary>
        public event GUICommandEventHandler MhzImportSDCRequested;

		/// <summary>
		/// Export link data to *.csv file event.
		/// </summary>
        public event GUICommandEventHandler MhzExportRequested;

		/// <summary>
		/// AddressBook requested.
		/// </summary>
        public event GUICommandEventHandler ShowAddressBookRequested;

		#endregion EVENTS

		#region STRUCTS

		#endregion STRUCTS

        #region STATIC FIELDS

        /// <summary>
        /// Built once in the constructor from the loaded XML configuration. It holds the component
        /// list, creates and removes components, answers GMC method calls and raises the GMC events
        /// this class relays. Whether it is already set when the constructor fails decides whether
        /// the exception is rethrown.
        /// </summary>
        private readonly GUIMasterComponentManager _componentManager;

		/// <summary>
		/// Host-supplied values read by key in CreateGMConstructorParameters. If a component case
		/// asks for a key that is missing, the Dictionary indexer throws KeyNotFoundException while
		/// that component is being created.
		/// </summary>
		private readonly Dictionary<string, object> _constructorParams;
        /// <summary>
        /// Decides which modules CheckIfRequiredModulesPresent demands and which components
        /// InitAllComponents builds at start-up.
        /// </summary>
        private readonly AppType _applicationType;

        /// <summary>
        /// Handed to GenericUtilities.InitApplication during Init.
        /// </summary>
        private GuiMasterVisualMode _visualMode;

        /// <summary>
        /// Set from the same constructor argument as _isValidatorVisible. When true, application
        /// types other than VC3Core must configure validityManager and have it built at Init.
        /// </summary>
        private readonly bool _isValidityManagerPresent;
        /// <summary>
        /// Passed to GenericUtilities.InitApplication during Init.
        /// </summary>
        private bool _isValidatorVisible;
        private string _imagePath;
        /// <summary>
        /// Copied to the resource manager's TextID property near the end of Init.
        /// </summary>
        private bool _textID;

        #endregion STATIC FIELDS

        #region FIELDS

        /// <summary>
        /// One model per configuration entry accepted by InitAllComponents, in configuration order.
        /// Lookups use List.Find by Name, so with duplicate names the first entry wins and a
        /// missing name yields null.
        /// </summary>
        private readonly List<GUIMasterControlModel> _guiMasterControlModels = new List<GUIMasterControlModel>();

        /// <summary>
        /// Full path of the configuration file; the constructor overwrites the raw argument with
        /// the path combined onto _basePath.
        /// </summary>
        private readonly string _xmlGMPath;
        /// <summary>
        /// Folder the configuration file name is resolved against.
        /// </summary>
        private readonly string _basePath;
        #endregion FIELDS

        #region CONSTRUCTORS

        /// <summary>
        /// Initializes a new instance of the <see cref="GUIMasterManager"/> class.
        /// </summary>
        public GUIMasterManager(BTThemeParser themeParser, Hashtable appAttributesHT, bool textID, bool isValidatorVisible, AppType applicationType, GuiMasterVisualMode visualMode, string imagePath, string basePath, string xmlGMPath, Dictionary<string, object> constructorParams, bool autoInit)
		{
			// Any failure in this block is reported through ErrorCollected; the catch decides
			// whether it also reaches the caller.
			try
			{
			    // A readonly field, so it can only be assigned in a constructor; it holds the same
			    // value that _isValidatorVisible receives below.
			    _isValidityManagerPresent = isValidatorVisible;

                LogManager.Log("--> GUIMaster launched");
                LogManager.LogTiming("--> GUIMaster launched...");
                
                this._basePath = basePath;
                // Temporary value, replaced a few lines down by the path combined with the base
                // folder.
                this._xmlGMPath = xmlGMPath;
				this._constructorParams = constructorParams;
			    this._applicationType = applicationType;

                _visualMode = visualMode;

				// Stored in a static property, so the parser is shared by every user of
				// GenericUtilities, not just this instance.
				GenericUtilities.ThemeParser = themeParser;

                LogManager.LogTiming("--> GUIMaster getting app attributes...");
				GenericUtilities.GetAppAttributes(appAttributesHT);
			    LogManager.LogTiming("--> GUIMaster getting app attributes ok!");

				// For example, basePath C:\App and xmlGMPath conf\gm.xml give C:\App\conf\gm.xml.
				// If xmlGMPath is already rooted, Path.Combine returns it unchanged and basePath
				// is ignored.
				this._xmlGMPath = Path.Combine(this._basePath, xmlGMPath);

				// A missing file stops construction before the component manager exists, so the
				// catch below rethrows this exception to the caller.
				if (!File.Exists(this._xmlGMPath))
				    throw new BTException(String.Format(Localizer.GetString("err.confFileNotFound"), this._xmlGMPath));

                LogManager.LogTiming("--> GUIMaster loading conf file...");

                XmlDocument guiMasterConfDoc = new XmlDocument();
				// XmlDocument.Load throws on a malformed file; that also happens before
				// _componentManager is set, so it is rethrown.
				guiMasterConfDoc.Load(this._xmlGMPath);

                LogManager.LogTiming("--> GUIMaster loading conf file ok!");

                LogManager.LogTiming("--> GUIMaster Init ComponentManager...");
                // From here on _componentManager is non-null, which changes how the catch handles
                // any later exception.
                this._componentManager = new GUIMasterComponentManager(guiMasterConfDoc);
                LogManager.LogTiming("--> GUIMaster Init ComponentManager ok!");

			    this._isValidatorVisible = isValidatorVisible;
                this._imagePath = imagePath;
                this._textID = textID;


                // With autoInit false the caller must call Init itself before using components or
                // expecting relayed events. The shorter constructor overload passes true.
                if (autoInit)
                    this.Init();
			}
			catch (Exception ex)
			{
				// Raised only if a handler is attached; the original exception is passed along
				// with the ERRORINGUIMASTER code.
				if (this.ErrorCollected != null)
				    this.ErrorCollected(this, new BTException(CalraVia.Core.Events.ErrorCode.ERRORINGUIMASTER, ex));
				// Rethrows only when the failure happened before the component manager was built.
				// A later failure is swallowed after being reported, including one from Init such
				// as a missing required module, and the caller still receives the instance.
				if (this._componentManager == null)
				    throw;
			}
		}

        /// <summary>
        /// Convenience overload that always runs Init during construction.
        /// </summary>
        public GUIMasterManager(BTThemeParser themeParser, Hashtable appAttributesHT, bool textID, bool isValidatorVisible,
                                AppType applicationType, GuiMasterVisualMode visualMode, string imagePath, string basePath,
                                string xmlGMPath, Dictionary<string, object> constructorParams) : this(themeParser, appAttributesHT, textID, isValidatorVisible, applicationType, visualMode, imagePath, basePath, xmlGMPath, constructorParams, true)
        {
            
        }

        #endregion CONSTRUCTORS

        #region FUNCTIONS

        /// <summary>
        /// Runs start-up in a fixed order: localization, component creation, application setup,
        /// then event wiring. Calling it a second time would add duplicate models and subscribe
        /// every handler again, so each relayed event would then fire twice.
        /// </summary>
        public void Init()
        {
            // Runs first because InitGMControl and CreateGMComponent, reached from
            // InitAllComponents, read Localizer.ResourceManager.
            GenericUtilities.InitLocalization();

            LogManager.LogTiming("--> GUIMaster Init all components...");
            this.InitAllComponents();
            LogManager.LogTiming("--> GUIMaster Init all components ok!");

            LogManager.LogTiming("--> GUIMaster Init application...");
            // Receives the component manager after InitAllComponents has filled it, so the
            // start-up components already exist when this runs.
            GenericUtilities.InitApplication(_isValidatorVisible, _visualMode, _imagePath, this._componentManager);
			LogManager.LogTiming("--> GUIMaster Init application ok!");

            ((BTResourceManager)Localizer.ResourceManager).TextID = _textID;
            
            // Event wiring comes last; AppHelper.Controller is only used here after
            // InitApplication has run.
            this.AssignEventHandlers();
			// Subscribes to the component manager's GMC events; each is re-raised below through
			// this class's matching public event.
			this.AssignEventHandlersToGMCManager();

            LogManager.LogTiming("--> GUIMaster launched ok!");
        }

		/// <summary>
		/// Each += here is paired with a -= in UnassignEventHandlersToGMCManager, which Dispose
		/// calls to let the component manager stop calling into this instance.
		/// </summary>
		private void AssignEventHandlersToGMCManager()
		{
            this._componentManager.GMCEventRaised += ComponentManagerGMCEventRaised;
            this._componentManager.GMCErrorEventRaised += ComponentManagerGMCErrorEventRaised;
			this._componentManager.GMCTimeConsumingTaskEndedEventRaised+=new GMCTimeConsumingTaskEndedEventHandler(ComponentManager_GMCTimeConsumingTaskEndedEventRaised);
			this._componentManager.GMCTimeConsumingTaskProgressReportedEventRaised+=new  GMCTimeConsumingTaskProgressReportedEventHandler(ComponentManager_GMCTimeConsumingTaskProgressReportedEventRaised);
			// The component manager names this event GMCTimeConsumingTaskStartedEventStarted,
			// while this class re-raises it as GMCTimeConsumingTaskStartedEventRaised.
			this._componentManager.GMCTimeConsumingTaskStartedEventStarted+=new GMCTimeConsumingTaskStartedEventHandler(ComponentManager_GMCTimeConsumingTaskStartedEventStarted);
		}

	    /// <summary>
	    /// Called from Dispose. Removing a handler that was never added is a no-op for C# events,
	    /// so this does not fail if Init never ran.
	    /// </summary>
	    private void UnassignEventHandlersToGMCManager()
        {
            this._componentManager.GMCEventRaised -= ComponentManagerGMCEventRaised;
            this._componentManager.GMCErrorEventRaised -= ComponentManagerGMCErrorEventRaised;
            
            this._componentManager.GMCTimeConsumingTaskEndedEventRaised -= ComponentManager_GMCTimeConsumingTaskEndedEventRaised;
            this._componentManager.GMCTimeConsumingTaskProgressReportedEventRaised -= ComponentManager_GMCTimeConsumingTaskProgressReportedEventRaised;
            this._componentManager.GMCTimeConsumingTaskStartedEventStarted -= ComponentManager_GMCTimeConsumingTaskStartedEventStarted;
        }

        /// <summary>
        /// Subscribes one private relay per controller event. Each relay checks whether the
        /// matching public event has subscribers and forwards the call to it.
        /// </summary>
        private void AssignEventHandlers()
        {

			// MainFormClosed and LanguageChanged return bool, so their relays pass a subscriber's
			// answer back to the controller.
			AppHelper.Controller.MainFormClosed += Controller_MainFormClosed;
			AppHelper.Controller.LanguageChanged += Controller_LanguageChanged;
			AppHelper.Controller.InitialMenuMatricialRequested += ControllerInitialMenuMatricialRequested;
            AppHelper.Controller.NewProjectRequested += Controller_NewProjectRequested;
            AppHelper.Controller.SaveProjectRequested += Controller_SaveProjectRequested;
            AppHelper.Controller.OpenProjectRequested += Controller_OpenProjectRequested;
            AppHelper.Controller.AppInfoRequested += Controller_AppInfoRequested;
            AppHelper.Controller.UploadRequested += Controller_UploadRequested;
            AppHelper.Controller.DownloadRequested += Controller_DownloadRequested;
            AppHelper.Controller.UpdateFirmwareRequested += Controller_UpdateFirmwareRequested;
            AppHelper.Controller.DeviceInfoRequested += Controller_DeviceInfoRequested;
            AppHelper.Controller.ImportRequested += Controller_ImportRequested;
			AppHelper.Controller.CSVExportRequested += Controller_CSVExportRequested;
			AppHelper.Controller.NewPlantRequested += Controller_NewPlantRequested;
            AppHelper.Controller.OpenPlantRequested += Controller_OpenPlantRequested;
            AppHelper.Controller.SavePlantRequested += Controller_SavePlantRequested;
            AppHelper.Controller.ConfigureDeviceRequested += Controller_ConfigureDeviceRequested;
            AppHelper.Controller.RemoveDeviceRequested += Controller_RemoveDeviceRequested;
            AppHelper.Controller.ExportDeviceRequested += Controller_ExportDeviceRequested;
            AppHelper.Controller.ImportDeviceRequested += Controller_ImportDeviceRequested;
            AppHelper.Controller.CopyRequested += Controller_CopyRequested;
            AppHelper.Controller.PasteRequested += Controller_PasteRequested;
            // CheckDevicesRequested takes a list of device codes and returns bool, rather than
            // following the sender/param pattern.
            AppHelper.Controller.CheckDevicesRequested += Controller_CheckDevicesRequested;
            AppHelper.Controller.AddDevicesRequested += Controller_AddDevicesRequested;
            AppHelper.Controller.ShowBackOfficeRequested += Controller_ShowBackOfficeRequested;
            AppHelper.Controller.HideBackOfficeRequested += Controller_HideBackOfficeRequested;
            AppHelper.Controller.CheckUpdatesRequested += Controller_CheckUpdatesRequested;
            AppHelper.Controller.MhzImportRequested += Controller_MhzImportRequested;
            AppHelper.Controller.MhzImportSDCRequested += Controller_MhzImportSDCRequested;
            AppHelper.Controller.MhzExportRequested += Controller_MhzExportRequested;
			AppHelper.Controller.ChangeDeviceRequested += Controller_ChangeDeviceRequested;
			AppHelper.Controller.BeginMonitoringRequested += Controller_BeginMonitoringRequested;
			AppHelper.Controller.StopMonitoringRequested += Controller_StopMonitoringRequested;
			AppHelper.Controller.PrintToFileRequested += Controller_PrintToFileRequested;
			AppHelper.Controller.ActivateLoggingRequested += Controller_ActivateLoggingRequested;
			AppHelper.Controller.TestSelectionAndRunSelected += Controller_TestSelectionAndRunSelected;
			AppHelper.Controller.NodesVisibilitySelectionRequested += Controller_BusNodesVisibilitySelectionRequested;
			AppHelper.Controller.AbortRequested += Controller_AbortRequested;

			//VC3 Related Events
            AppHelper.Controller.ShowSupportedVersionsRequested += Controller_ShowSupportedVersionsRequested;
            // VC3CoreExecuteRequired carries an operation name and an argument list instead of
            // sender and param.
            AppHelper.Controller.VC3CoreExecuteRequired += Controller_VC3CoreExecuteRequired;
			
			AppHelper.Controller.ShowAddressBookRequested += Controller_ShowAddressBookRequested;
			AppHelper.Controller.LaunchConfigSwRequested += Controller_LaunchConfigSwRequested;
			AppHelper.Controller.DownloadConfigSwRequested += Controller_DownloadConfigSwRequested;
			// CheckSwInstallationRequired returns a bool answer that its relay defaults to false
			// when nobody handles it.
			AppHelper.Controller.CheckSwInstallationRequired += Controller_CheckSwInstallationRequired;
        }

	    /// <summary>
	    /// Mirror of AssignEventHandlers, called from Dispose so the controller events listed here
	    /// stop reaching this instance.
	    /// </summary>
	    private void UnassignEventHandlers()
        {

			AppHelper.Controller.MainFormClosed -= Controller_MainFormClosed;
			AppHelper.Controller.LanguageChanged -= Controller_LanguageChanged;
			AppHelper.Controller.InitialMenuMatricialRequested -= ControllerInitialMenuMatricialRequested;
            AppHelper.Controller.NewProjectRequested -= Controller_NewProjectRequested;
            AppHelper.Controller.SaveProjectRequested -= Controller_SaveProjectRequested;
            AppHelper.Controller.OpenProjectRequested -= Controller_OpenProjectRequested;
            AppHelper.Controller.AppInfoRequested -= Controller_AppInfoRequested;
            AppHelper.Controller.UploadRequested -= Controller_UploadRequested;
            AppHelper.Controller.DownloadRequested -= Controller_DownloadRequested;
            AppHelper.Controller.UpdateFirmwareRequested -= Controller_UpdateFirmwareRequested;
            AppHelper.Controller.DeviceInfoRequested -= Controller_DeviceInfoRequested;
            AppHelper.Controller.ImportRequested -= Controller_ImportRequested;
			AppHelper.Controller.CSVExportRequested -= Controller_CSVExportRequested;
			AppHelper.Controller.NewPlantRequested -= Controller_NewPlantRequested;
            AppHelper.Controller.OpenPlantRequested -= Controller_OpenPlantRequested;
            AppHelper.Controller.SavePlantRequested -= Controller_SavePlantRequested;
            AppHelper.Controller.ConfigureDeviceRequested -= Controller_ConfigureDeviceRequested;
            AppHelper.Controller.RemoveDeviceRequested -= Controller_RemoveDeviceRequested;
            AppHelper.Controller.ExportDeviceRequested -= Controller_ExportDeviceRequested;
            AppHelper.Controller.ImportDeviceRequested -= Controller_ImportDeviceRequested;
            AppHelper.Controller.CheckDevicesRequested -= Controller_CheckDevicesRequested;
            AppHelper.Controller.AddDevicesRequested -= Controller_AddDevicesRequested;
            AppHelper.Controller.ShowBackOfficeRequested -= Controller_ShowBackOfficeRequested;
            AppHelper.Controller.HideBackOfficeRequested -= Controller_HideBackOfficeRequested;
            AppHelper.Controller.CheckUpdatesRequested -= Controller_CheckUpdatesRequested;
            AppHelper.Controller.MhzImportRequested -= Controller_MhzImportRequested;
            AppHelper.Controller.MhzImportSDCRequested -= Controller_MhzImportSDCRequested;
            AppHelper.Controller.MhzExportRequested -= Controller_MhzExportRequested;
			AppHelper.Controller.ChangeDeviceRequested -= Controller_ChangeDeviceRequested;
			AppHelper.Controller.BeginMonitoringRequested -= Controller_BeginMonitoringRequested;
			AppHelper.Controller.StopMonitoringRequested -= Controller_StopMonitoringRequested;
			AppHelper.Controller.PrintToFileRequested -= Controller_PrintToFileRequested;
			AppHelper.Controller.ActivateLoggingRequested -= Controller_ActivateLoggingRequested;
			AppHelper.Controller.TestSelectionAndRunSelected -= Controller_TestSelectionAndRunSelected;
			AppHelper.Controller.NodesVisibilitySelectionRequested -= Controller_BusNodesVisibilitySelectionRequested;
			AppHelper.Controller.AbortRequested -= Controller_AbortRequested;

			//VC3 Related Events
			AppHelper.Controller.ShowSupportedVersionsRequested -= Controller_ShowSupportedVersionsRequested;
            AppHelper.Controller.VC3CoreExecuteRequired -= Controller_VC3CoreExecuteRequired;
			
			AppHelper.Controller.ShowAddressBookRequested -= Controller_ShowAddressBookRequested;
			AppHelper.Controller.LaunchConfigSwRequested -= Controller_LaunchConfigSwRequested;
			AppHelper.Controller.DownloadConfigSwRequested -= Controller_DownloadConfigSwRequested;
			AppHelper.Controller.CheckSwInstallationRequired -= Controller_CheckSwInstallationRequired;
        }

		/// <summary>
		/// Forwards both arguments unchanged; nothing happens when no handler is attached.
		/// </summary>
		private void Controller_VC3CoreExecuteRequired(string operation,List<string> operationVar)
		{
			if (VC3CoreExecuteRequired != null)
				VC3CoreExecuteRequired(operation,operationVar);
		}
		
        private void Controller_ShowSupportedVersionsRequested(object sender, object param)
        {
			if (ShowSupportedVersionsRequested != null)
				ShowSupportedVersionsRequested(sender, param);
        }

        /// <summary>
        /// Relays the controller's NodesVisibilitySelectionRequested, keeping the controller's
        /// sender.
        /// </summary>
        private void Controller_BusNodesVisibilitySelectionRequested(object sender, object param)
        {
            if ( NodesVisibilitySelectionRequested != null )
                NodesVisibilitySelectionRequested(sender, param);
        }

		/// <summary>
		/// Keeps the controller's sender, as do the relays from here through
		/// InitialMenuMatricialRequested.
		/// </summary>
		private void Controller_TestSelectionAndRunSelected(object sender, object param)
		{
			if (TestSelectionAndRunSelected != null)
                TestSelectionAndRunSelected(sender, param);
		}

		private void Controller_AbortRequested(object sender, object param)
		{
			if (AbortRequested != null)
				AbortRequested(sender, param);
		}

		private void Controller_ActivateLoggingRequested(object sender, object param)
		{
			if (ActivateLoggingRequested != null)
				ActivateLoggingRequested(sender, param);
		}

		private void Controller_PrintToFileRequested(object sender, object param)
        {
			if (PrintToFileRequested != null)
				PrintToFileRequested(sender, param);
        }

		private void Controller_ChangeDeviceRequested(object sender, object param)
		{
			if (this.ChangeDeviceRequested != null)
				this.ChangeDeviceRequested(sender, param);
		}

		private void Controller_BeginMonitoringRequested(object sender, object param)
        {
			if (BeginMonitoringRequested != null)
				BeginMonitoringRequested(sender, param);
        }

		private void Controller_StopMonitoringRequested(object sender, object param)
        {
			if (StopMonitoringRequested != null)
				StopMonitoringRequested(sender, param);
        }
		
		private void ControllerInitialMenuMatricialRequested(object sender, object param)
		{
			if (InitialMenuMatricialRequested != null)
				InitialMenuMatricialRequested(sender, param);
		}
		
		/// <summary>
		/// From this relay through the project relays below, the controller's sender is replaced by
		/// this manager, so subscribers see the GUI master as the source.
		/// </summary>
		private void Controller_CSVExportRequested(object sender, object param)
		{
			if (this.CSVExportRequested != null)
				this.CSVExportRequested(this, param);
		}
		
        private void Controller_ImportRequested(object sender, object param)
        {
			if (this.ImportRequested != null)
				this.ImportRequested(this, param);
        }

        private void Controller_DeviceInfoRequested(object sender, object param)
        {
            if (this.DeviceInfoRequested != null)
                this.DeviceInfoRequested(this, param);
        }

        private void Controller_UpdateFirmwareRequested(object sender, object param)
        {
            if (this.UpdateFirmwareRequested != null)
                this.UpdateFirmwareRequested(this, param);
        }

        private void Controller_DownloadRequested(object sender, object param)
        {
            if (this.DownloadRequested != null)
                this.DownloadRequested(this, param);
        }

        private void Controller_UploadRequested(object sender, object param)
        {
            if (this.UploadRequested != null)
                this.UploadRequested(this, param);
        }

        private void Controller_CheckUpdatesRequested(object sender, object param)
        {
            if (this.CheckUpdatesRequested != null)
                this.CheckUpdatesRequested(this, param);
        }

        private void Controller_MhzImportRequested(object sender, object param)
        {
            if (this.MhzImportRequested != null)
                this.MhzImportRequested(this, param);
        }

        private void Controller_MhzImportSDCRequested(object sender, object param)
        {
            if (this.MhzImportSDCRequested != null)
                this.MhzImportSDCRequested(this, param);
        }

        private void Controller_MhzExportRequested(object sender, object param)
        {
            if (this.MhzExportRequested != null)
                this.MhzExportRequested(this, param);
        }

		private void Controller_AppInfoRequested(object sender, object param)
		{
			if (AppInfoRequested != null)
                AppInfoRequested(this, param);
		}

        private void Controller_SaveProjectRequested(object sender, object param)
		{
			if (SaveProjectRequested != null)
                SaveProjectRequested(this, param);
		}

		private void Controller_NewProjectRequested(object sender, object param)
		{
			if (NewProjectRequested != null)
                NewProjectRequested(this, param);
		}

        private void Controller_OpenProjectRequested(object sender, object param)
        {
			if (OpenProjectRequested != null)
                OpenProjectRequested(this, param);
		}

		/// <summary>
		/// With no GUILanguageChanged handler the answer is true, so the controller is told the
		/// change may go ahead. With several handlers, the multicast delegate returns the last
		/// handler's result.
		/// </summary>
		private bool Controller_LanguageChanged(object sender, string languageCode)
		{
			if (GUILanguageChanged != null)
                return GUILanguageChanged(this, languageCode);

		    return true;
		}

		/// <summary>
		/// Returns false when GUIClosed has no handler; otherwise the last handler's result goes
		/// back to the controller.
		/// </summary>
		private bool Controller_MainFormClosed(object sender, bool isSaveRequested)
		{
			if (this.GUIClosed != null)
                return this.GUIClosed(this, isSaveRequested);

		    return false;
		}

		/// <summary>
		/// The plant, device, address book and configuration software relays below keep the
		/// controller's sender.
		/// </summary>
		private void Controller_SavePlantRequested(object sender, object param)
		{
			if (this.SavePlantRequested != null)
				this.SavePlantRequested(sender, param);
		}

        private void Controller_OpenPlantRequested(object sender, object param)
		{
			if (this.OpenPlantRequested != null)
                this.OpenPlantRequested(sender, param);
		}

		private void Controller_NewPlantRequested(object sender, object param)
		{
			if (this.NewPlantRequested != null)
				this.NewPlantRequested(sender, param);
		}

		private void Controller_ConfigureDeviceRequested(object sender, object param)
		{
			if (this.ConfigureDeviceRequested != null)
                this.ConfigureDeviceRequested(sender, param);
		}

		private void Controller_ShowAddressBookRequested(object sender, object param)
		{
			if (this.ShowAddressBookRequested != null)
				this.ShowAddressBookRequested(sender, param);
		}

		private void Controller_DownloadConfigSwRequested(object sender, object param)
		{
			if (this.DownloadConfigSwRequested != null)
				this.DownloadConfigSwRequested(sender, param);
		}

		/// <summary>
		/// Defaults to false, so with no handler the software is reported as not installed.
		/// </summary>
		private bool Controller_CheckSwInstallationRequired(string swNameWithVersion)
		{
			bool returnValue = false; 
			
			if (CheckSwInstallationRequired != null)
				returnValue = CheckSwInstallationRequired( swNameWithVersion);
			
			return returnValue;
		}

		private void Controller_LaunchConfigSwRequested(object sender, object param)
		{
			if (this.LaunchConfigSwRequested != null)
				this.LaunchConfigSwRequested(sender, param);
		}

		private void Controller_RemoveDeviceRequested(object sender, object param)
		{
			if (this.RemoveDeviceRequested != null)
				this.RemoveDeviceRequested(sender, param);
		}

		private void Controller_ExportDeviceRequested(object sender, object param)
		{
			if (this.ExportDeviceRequested != null)
				this.ExportDeviceRequested(sender, param);
		}

		private void Controller_ImportDeviceRequested(object sender, object param)
		{
			if (this.ImportDeviceRequested != null)
				this.ImportDeviceRequested(sender, param);
		}

		private void Controller_PasteRequested(object sender, object param)
		{
			if (this.PasteRequested != null)
				this.PasteRequested(sender, param);
		}
		
		private void Controller_CopyRequested(object sender, object param)
		{
			if (this.CopyRequested != null)
				this.CopyRequested(sender, param);
		}

		/// <summary>
		/// With no handler the check passes as true and no delegate is called; otherwise the result
		/// of the last attached handler is returned. For example, with no subscriber the result is
		/// true, and with one subscriber returning false it is false.
		/// </summary>
		private bool Controller_CheckDevicesRequested(List<string> devicesCodes)
		{
			return this.CheckDevicesRequested == null || this.CheckDevicesRequested(devicesCodes);
		}

		private void Controller_AddDevicesRequested(object sender, object param)
		{
			if (this.AddDevicesRequested != null)
				this.AddDevicesRequested(sender, param);
		}

        private void Controller_ShowBackOfficeRequested(object sender, object param)
		{
			if (this.ShowBackOfficeRequested != null)
				this.ShowBackOfficeRequested(sender, param);
		}

		private void Controller_ShowBabelsharkRequested(object sender, object param)
		{
			if (this.ShowbabelsharkRequested != null)
				this.ShowbabelsharkRequested(sender, param);
		}

        private void Controller_HideBackOfficeRequested(object sender, object param)
		{
			if (this.HideBackOfficeRequested != null)
				this.HideBackOfficeRequested(sender, param);
		}

        /// <summary>
        /// Shows the main window, then places the validity manager control according to the current
        /// visibility setting. It uses AppHelper.AppMainForm and the components built during Init,
        /// so it belongs after Init.
        /// </summary>
        public void Show()
        {
            // ElementHost.EnableModelessKeyboardInterop lets a WPF window opened modelessly from
            // Windows Forms receive keyboard input; it is called before the window is shown.
            System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(AppHelper.AppMainForm.GetWindow);

            AppHelper.AppMainForm.GetWindow.Show();

            UserControl valControl;
            Grafics grafics;
            var retValidity = _componentManager.GetWpfControlGUI("validityManager", out valControl);
            _componentManager.GetGraficsConfiguration("validityManager", out grafics);
            // Only the control lookup result decides; the Grafics lookup result is not checked. If
            // validityManager was never built, no placement call is made.
            if (retValidity == IncomingCallResult.Success)
                AppHelper.Controller.SetValidatorVisibility(GenericUtilities.IsValidatorVisible, "validityManager", valControl, grafics);
        }

        /// <summary>
        /// Forwards straight to the main form; no connection state is kept in this class.
        /// </summary>
        public void SetConnectedStateOnConnManager()
        {
            AppHelper.AppMainForm.SetConnectedState();
        }

        public void SetDisconnectedStateConnOnManager()
        {
            AppHelper.AppMainForm.SetDisconnectedState();
        }

        /// <summary>
        /// Set project status
        /// </summary>
        /// <param name="projectStatus"></param>
        public void SetProjectStatus(ProjectStatus projectStatus)
        {
            AppHelper.Controller.SetProjectStatus(projectStatus);
        }

        /// <summary>
        /// Set project validity
        /// </summary>
        /// <param name="isProjectValid"></param>
        public void SetProjectValidity(bool isProjectValid)
        {
            AppHelper.Controller.SetProjectValidity(isProjectValid);
        }

        /// <summary>
        /// Show file path
        /// </summary>
        /// <param name="fileName"></param>
        public void SetFileName(string fileName)
        {
            AppHelper.Controller.SetFileName(fileName);
        }

        /// <summary>
        /// The rotating-bar and progress methods from here to ReportProgressBar only forward to the
        /// controller. Nothing here tracks whether a bar is running, so callers pair Start and Stop
        /// themselves.
        /// </summary>
        public void StartRotatingBar()
        {
            AppHelper.Controller.StartRotatingBar();
        }

        public void StopRotatingBar()
        {
            AppHelper.Controller.StopRotatingBar();
        }

        public void StartProgressBarWait(int prgMaxValue)
        {
            AppHelper.Controller.StartProgressWait(prgMaxValue);
        }

        public void ShowProgressText(string value, string optionalText)
        {
            AppHelper.Controller.ShowProgressText(value, optionalText);
        }

        public void ReportProgressText(string value, string optionalText, bool showMaxValue)
        {
            AppHelper.Controller.ReportProgressText(value, optionalText, showMaxValue);
        }

        public void HideProgressText()
        {
            AppHelper.Controller.HideProgressText();
        }

        public void StopProgressBarWait()
        {
            AppHelper.Controller.StopProgressWait();
        }

        public void ReportProgressBar(int prgValue)
        {
            AppHelper.Controller.ReportProgress(prgValue);
        }

        /// <summary>
        /// Sets the modbus nodes to be displayed.
        /// </summary>
        /// <param name="modBusNodes">the modbus nodes.</param>
        [Obsolete]
        public void SetModBusNodeList(List<GenericTreeItem> modBusNodes)
        {
            AppHelper.Controller.SetModBusNodeList(modBusNodes);
        }

        [Obsolete("Use SetSDCVisible method instead")]
        public void SetSdcModule()
        {
            // Obsolete alias that simply calls SetSDCVisible.
            this.SetSDCVisible();
        }

        public void AddBackOfficeToGraphics()
        {
            AppHelper.Controller.AddBackOfficeToGraphics();
        }

		public void ShowBabelsharkModule()
		{
			AppHelper.Controller.ShowBabelsharkModule();
		}



        [Obsolete]
        public void SetCommandStatus()
        {
        }

        /// <summary>
        /// The return type is System.Windows.Controls.Control, the WPF type brought in by the using
        /// directives; the main form's window is returned as is.
        /// </summary>
        public Control GetGuiMasterForm()
        {
            return AppHelper.AppMainForm.GetWindow;
        }

        /// <summary>
        /// Dispose is public because MainForm must dispose memory. When user closes App
        /// it's not done automatically 
        /// </summary>
        public void Dispose()
        {
            // Controller subscriptions are removed first, then the component manager's. Registered
            // components are not disposed here; DisposeSdcModule, DisposeBabelshark and
            // DisposeComponent remove components individually.
            this.UnassignEventHandlers();
            this.UnassignEventHandlersToGMCManager();
        }

        /// <summary>
        /// Set SDC visible
        /// </summary>
        public void SetSDCVisible()
        {
            AppHelper.Controller.SetSDCVisible();
        }

        /// <summary>
        /// Changes the state of the PlantManager item menu depending on the number of devices in the Device Selector.
        /// </summary>
        /// <param name="deviceNumberInPlant">Number of devices present in the plant.</param>
        public void ChangePlantMenuItemStates(int deviceNumberInPlant)
        {
            AppHelper.Controller.ChangePlantMenuItemStates(deviceNumberInPlant);
        }

        /// <summary>
        /// Changes the state of the PlantManager item menu depending on the number of devices in the Device Selector.
        /// </summary>
        /// <param name="deviceSelectionMode">Current device selection mode (needed to discriminate on added/removed events).</param>
        /// <param name="selectedDevices">Currently added/removed device list.</param>
        public void ChangePlantMenuItemStates(DeviceSelectionModes deviceSelectionMode, List<BTDevice> selectedDevices)
        {
            AppHelper.Controller.ChangePlantMenuItemStates(deviceSelectionMode, selectedDevices);
        }

        [Obsolete("mantenuto per retrocompatibilià")]
        public void ChangePlantMenuItemStates(DeviceSelectionModes deviceSelectionMode, List<BTDevice> selectedBTDevices, bool externalConfDevSelected)
        {
            // The externalConfDevSelected flag is not used; the call goes to the controller's
            // three-list form with a new empty Device list.
            AppHelper.Controller.ChangePlantMenuItemStates(deviceSelectionMode, selectedBTDevices, new List<Device>());
        }

        public void ChangePlantMenuItemStates(DeviceSelectionModes deviceSelectionMode, List<BTDevice> selectedBTDevices, List<Device> selectedDevices)
        {
            AppHelper.Controller.ChangePlantMenuItemStates(deviceSelectionMode, selectedBTDevices, selectedDevices);
        }

        public void EnablePasteMenuItem(bool enable)
        {
            // Uses the fixed menu key paste; EnableMenuItems does the same for any set of keys.
            AppHelper.AppMainForm.ChangeMenuItemState("paste", enable);
        }

        public void EnableMenuItems(IEnumerable<string> keys, bool enable)
		{
			// A null key list is treated as nothing to change rather than as an error; an empty
			// list likewise changes nothing.
			if (keys == null)
				return;
            foreach (string key in keys)
            {
                AppHelper.AppMainForm.ChangeMenuItemState(key, enable);
            }
        }

        public void SetSelectedTab(string tabName)
        {
            AppHelper.AppMainForm.SetSelectedTab(tabName);
        }

        public void ShowMenuItems(IEnumerable<string> keys, bool show)
        {
            // Same null handling as EnableMenuItems, applied to visibility instead of enabled
            // state.
            if (keys == null)
                return;
            foreach (string key in keys)
            {
                AppHelper.AppMainForm.ChangeMenuItemVisibility(key, show);
            }
        }

        /// <summary>
        /// not supported
        /// </summary>
		/// <param name="hide"></param>
        [Obsolete("Use SwitchVisualMode method instead")]
        public void HidePlantManagerMenu(bool hide)
        {
            ;            
        }

        public void SetDeviceInformations(DeviceInformationBase deviceInformation)
        {
            // AppAttributes is static, so this device information is shared by the whole
            // application until ResetDeviceInformations sets it back to null.
            AppAttributes.DeviceInformations = deviceInformation;
        }

        public void ResetDeviceInformations()
        {
            AppAttributes.DeviceInformations = null;
        }

        public void ChangeLanguage(string languageCode, TxtResourceManager newMasterRes)
        {
            ;            
        }

        public void AddDevicesToPlantManager(IList devices)
        {
            AppHelper.Controller.AddDevicesToPlantManager(devices);
        }

        public void ClearDevicesOnPlantManager()
        {
            AppHelper.Controller.ClearDevicesOnPlantManager();
        }

        public void AddMostUsedDevicesToDeviceSelector(IList devices)
        {
            AppHelper.Controller.AddMostUsedDevicesToDeviceSelector(devices);
        }

        public void SetBlinkingEnabledPane(string key)
        {
            AppHelper.AppMainForm.SetBlinkingEnabledPane(key);
        }

        public void StartBlinkPane(string key, BlinkType blinkType)
        {
            AppHelper.AppMainForm.StartBlinkPane(key, blinkType);
        }

        /// <summary>
        /// Builds one control model per accepted configuration entry, then instantiates only the
        /// components the application type needs at start-up. The sdc, BackOffice and Babelshark
        /// models are created here, but their components are built later through CreateSdcModule,
        /// CreateBackOffice and CreateBabelshark.
        /// </summary>
        private void InitAllComponents()
        {

            // Throws before any model is created if a required entry is missing; that exception
            // leaves Init and, under autoInit, is caught and swallowed by the constructor.
            CheckIfRequiredModulesPresent();

            GUIMasterControlModel ctrl;

            foreach (Component cfg in this._componentManager.ComponentsToBeLoaded)
            {
                // An IsOnlyLog entry is skipped only when the current log level is DEBUG; at any
                // other level it gets a model like every other entry.
                if(cfg.IsOnlyLog )
                {
                    if (LogManager.GetLogLevel() == GUIMasterCommon.LogLevel.DEBUG)
                    continue; //skip if GuiMaster conf file defines  as only for LOG
                }

                ctrl = new GUIMasterControlModel(cfg.Name, cfg.GraficsConfig);
                this._guiMasterControlModels.Add(ctrl);
            }
            // VC3Core builds validityManager in its switch case below whatever this flag says, so
            // this branch only covers the other application types.
            if(_isValidityManagerPresent)
            {
                if(_applicationType != AppType.VC3Core )
                {
                    // Find returns null when no model has that name, and InitGMControl then
                    // returns without doing anything.
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "validityManager"), null);
                }
            }

		    // Example: with the validity flag set, DeviceConfiguration creates validityManager,
		    // deviceSelector, upnpSearcher and plantManager, in that order. ProjectConfiguration
		    // creates only validityManager here, and only if the flag is set.
		    switch ( this._applicationType)
		    {
                case AppType.DeviceConfiguration:
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "deviceSelector"),null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "upnpSearcher"), null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "plantManager"), null);
                    break;
                
                case AppType.ProjectConfiguration:
                    break;

                case AppType.VC3Core:
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "deviceSelector"), null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "plantManager3"), null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "scsScanner"),null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "upnpSearcher"), null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "keyOConfig"), null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "projectView"), null);
                    InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "validityManager"), null);
                    break;
                
                default:
                    break;
            }

        }

        /// <summary>
        /// Creates one component from its model and registers it with the component manager; a null
        /// model is ignored. Creation errors are shown in a WPF message box and logged, and the
        /// component is then not added, so the error never reaches the caller and IsGMCNull reports
        /// the key as absent.
        /// </summary>
        private void InitGMControl(GUIMasterControlModel ctrl, Dictionary<string, object> extraParams)
        {
			if (ctrl == null)
				return;

			string initingComponentInfo;

            // The localized status text is built only when someone listens to CmpStatusChanged.
            if (this.CmpStatusChanged != null)
            {
                initingComponentInfo = Localizer.ResourceManager.GetString("initingComponent", ctrl.Name);
                this.CmpStatusChanged(initingComponentInfo);
            }
           
            LogManager.LogTiming(String.Format("--> GUIMaster Init GM Control {0}....", ctrl.Name));

            CalraVia.GUIMasterComponent.GUIMasterComponent component;
            try
            {
                component = this.CreateGMComponent(ctrl, extraParams);
            }
            catch (Exception exception)
            {
                WpfMessageBox.Show(exception.Message, AppAttributes.SoftwareFriendlyName, WpfMessageBoxButton.OK, WpfMessageBoxImage.Exclamation);
                LogManager.Log(exception.Message);
                return;
            }
			// The component is registered together with its model. CreateGMComponent has already
			// set GMCKey to the model name, which is the key the other methods here pass to the
			// component manager.
			this._componentManager.Add(component,ctrl);
            
            LogManager.LogTiming(String.Format("--> GM Control {0} inited correctly!", ctrl.Name));
        }

        /// <summary>
        /// Required entries: for any type other than VC3Core, sdc, plus validityManager when the
        /// flag is set. DeviceConfiguration and VC3Core also need upnpSearcher, deviceSelector and
        /// either plantManager or plantManager3, and DeviceConfiguration alone also needs
        /// BackOffice. For example, a ProjectConfiguration setup needs only sdc. The first missing
        /// entry throws a BTException with NEEDEDSOFTWAREMODULE and that entry's name.
        /// </summary>
        private void CheckIfRequiredModulesPresent()
        {
            if (_applicationType != AppType.VC3Core)
            {
                if (!this._componentManager.ComponentsToBeLoaded.Exists(c => c.Name == "sdc"))
                    throw new BTException(CalraVia.Core.Events.ErrorCode.NEEDEDSOFTWAREMODULE, "sdc");

                if (_isValidityManagerPresent)
                {
                    if (!this._componentManager.ComponentsToBeLoaded.Exists(c => c.Name == "validityManager"))
                        throw new BTException(CalraVia.Core.Events.ErrorCode.NEEDEDSOFTWAREMODULE, "validityManager");
                }
            }

            if (_applicationType == AppType.DeviceConfiguration || _applicationType == AppType.VC3Core)
            {
                if (!this._componentManager.ComponentsToBeLoaded.Exists(c => c.Name == "upnpSearcher"))
                    throw new BTException(CalraVia.Core.Events.ErrorCode.NEEDEDSOFTWAREMODULE, "upnpSearcher");

                // Either plant manager variant satisfies the check, but a failure always names
                // plantManager.
                if (!this._componentManager.ComponentsToBeLoaded.Exists(c => c.Name == "plantManager" || c.Name == "plantManager3"))
                    throw new BTException(CalraVia.Core.Events.ErrorCode.NEEDEDSOFTWAREMODULE, "plantManager");

                if (!this._componentManager.ComponentsToBeLoaded.Exists(c => c.Name == "deviceSelector"))
                    throw new BTException(CalraVia.Core.Events.ErrorCode.NEEDEDSOFTWAREMODULE, "deviceSelector");

                if (_applicationType != AppType.VC3Core)
                {
                    if (!this._componentManager.ComponentsToBeLoaded.Exists(c => c.Name == "BackOffice"))
                        throw new BTException(CalraVia.Core.Events.ErrorCode.NEEDEDSOFTWAREMODULE, "BackOffice");
                }
            }
        }

        [Obsolete("call ChangeLanguagesOnEveryGMC(string, TxtResourceManager, TxtResourceManager)")]
        public void ChangeLanguagesOnEveryGMC(string languageCode, TxtResourceManager resourceManager)
        {
            // Passes null for the current device resource manager.
            ChangeLanguagesOnEveryGMC(languageCode, resourceManager, null);
        }

        /// <summary>
        /// Sends the same parameter dictionary instance, keyed langCode, newMasterRes and
        /// currentDeviceResManager, to each listed component's ChangeLanguage method. Call results
        /// are not checked, so the loop continues past a failed call unless CallGMCMethod throws.
        /// </summary>
        public void ChangeLanguagesOnEveryGMC(string languageCode, TxtResourceManager applicationResourceManager, TxtResourceManager currentDeviceResManager)
        {
            var parameters = new Dictionary<string, object> { { "langCode", languageCode }, { "newMasterRes", applicationResourceManager }, { "currentDeviceResManager", currentDeviceResManager } };

            foreach (var component in this._componentManager.ComponentList)
            {
                // IsGMCNull is the negation of IsComponentInList, so only keys the manager reports
                // as present are called.
                if (this.IsGMCNull(component.GMCKey)) continue;
				this.CallGMCMethod(component.GMCKey, "ChangeLanguage", parameters);
            }
        }

        /// <summary>
        /// Calls the lock method key on every present component with an empty parameter dictionary.
        /// SetVC3CoreTaskUnlockMethodOnEveryGMC below follows the same pattern with the unlock key.
        /// </summary>
        public void SetVC3CoreTaskLockMethodOnEveryGMC()
        {
            foreach (var component in this._componentManager.ComponentList)
            {
                if (this.IsGMCNull(component.GMCKey)) continue;
                this.CallGMCMethod(component.GMCKey, "SetVC3CoreTaskLoc", new Dictionary<string, object>());
            }
        }

        public void SetVC3CoreTaskUnlockMethodOnEveryGMC()
        {
            foreach (var component in this._componentManager.ComponentList)
            {
                if (this.IsGMCNull(component.GMCKey)) continue;
                this.CallGMCMethod(component.GMCKey, "SetVC3CoreTaskUnlock", new Dictionary<string, object>());
            }
        }

        /// <summary>
        /// Sets the SDC project Xml; this method is called only by Project Configurator after loading the project.
        /// Every GMC which manages a project xml node will receive the part it needs.
        /// </summary>
        /// <param name="projectXml">Xml project.</param>
        /// <param name="action">Action to be taken.</param>
        /// <param name="additionalParameters">Additional parameters to be sent.</param>
        public void SetProjectXml(XmlDocument projectXml, CalraVia.Core.CommonEnums.SetProjectXmlAction action, Dictionary<string, object> additionalParameters)
        {
            // Nothing is done when the manager returns null or an empty collection.
            var gmcs = this._componentManager.GetGuiMasterComponentsThatManageProjectXml();
            if (gmcs == null || gmcs.Count == 0) return;

            // Each component receives this manager as sender, along with the same document, action
            // and dictionary.
            foreach (var component in gmcs)
                component.SetProjectXml(this, projectXml, action, additionalParameters);
        }

        /// <summary>
        /// Sets the SDC project Xml; this method is called only by Project Configurator after loading the project.
        /// Every GMC which manages a project xml node will receive the part it needs.
        /// </summary>
        /// <param name="projectXml">Xml project.</param>
        /// <param name="action">Action to be taken.</param>
        /// <param name="additionalParameters">Additional parameters to be sent.</param>
        [Obsolete("call SetProjectXml(XmlDocument, CalraVia.Core.CommonEnums.SetProjectXmlAction, Dictionary<string, object>) overload of this method")]
        public void SetProjectXml(XmlDocument projectXml, CalraVia.SdcComponent.Interfaces.SetProjectXmlAction action, Dictionary<string, object> additionalParameters)
        {
            var gmcs = this._componentManager.GetGuiMasterComponentsThatManageProjectXml();
            if (gmcs == null || gmcs.Count == 0) return;

            foreach (var component in gmcs)
            {
            }
        }

		/// <summary>
		/// Thin pass-through; the result code comes straight from the component manager, and the
		/// overload below also hands back the method's return value.
		/// </summary>
		public IncomingCallResult CallGMCMethod(string gmcKey, string methodKey, Dictionary<string, object> parameters)
		{
			return this._componentManager.CallGMCMethod(gmcKey, methodKey, parameters);
		}

		public IncomingCallResult CallGMCMethod(string gmcKey, string methodKey, Dictionary<string, object> parameters, out object returnValue)
		{
			return this._componentManager.CallGMCMethod(gmcKey, methodKey, parameters, out returnValue);
		}

		/// <summary>
		/// True when the key is not in the manager's list, which also covers a component whose
		/// creation failed in InitGMControl.
		/// </summary>
		public bool IsGMCNull(string gmcKey)
		{
			return !this._componentManager.IsComponentInList(gmcKey);
		}

		/// <summary>
		/// Retrieves the gui of a gmc of type wpf.
		/// </summary>
		/// <param name="gmcKey">Gmc key.</param>
		/// <param name="returnValue">Returning gui</param>
		/// <returns>execution result</returns>
		public IncomingCallResult GetWpfControlGUI(string gmcKey, out UserControl returnValue)
		{
			return this._componentManager.GetWpfControlGUI(gmcKey, out returnValue);
		}

		/// <summary>
		/// Retrieves the gui of a gmc of type winforms.
		/// </summary>
		/// <param name="gmcKey">Gmc key.</param>
		/// <param name="returnValue">Returning gui</param>
		/// <returns>execution result</returns>
		public IncomingCallResult GetWFormsControlGUI(string gmcKey, out System.Windows.Forms.UserControl returnValue)
		{
			return this._componentManager.GetWFormsControlGUI(gmcKey, out returnValue);
		}

		/// <summary>
		/// Unregisters the component from the component manager only. Unlike DisposeSdcModule, it
		/// neither calls the component's Dispose method nor removes its control from the main form.
		/// </summary>
		public void DisposeComponent(string gmcKey)
		{
			this._componentManager.Remove(gmcKey);
		}

		/// <summary>
		/// The time-consuming-task and error relays return a subscriber's EventAssignmentStatus, or
		/// NotManaged when no one listens, and that value goes back to the component manager that
		/// raised the event.
		/// </summary>
		private EventAssignmentStatus ComponentManager_GMCTimeConsumingTaskStartedEventStarted(string gmcKey, string taskId, TimeConsumingTaskMode timeConsumingTaskMode, int maxProgressValue)
		{
			if (this.GMCTimeConsumingTaskStartedEventRaised != null)
				return this.GMCTimeConsumingTaskStartedEventRaised(gmcKey, taskId, timeConsumingTaskMode, maxProgressValue);

		    return EventAssignmentStatus.NotManaged;
		}

		private EventAssignmentStatus ComponentManager_GMCTimeConsumingTaskProgressReportedEventRaised(string gmcKey, string taskId, int progressValue)
		{
			if (this.GMCTimeConsumingTaskProgressReportedEventRaised != null)
				return this.GMCTimeConsumingTaskProgressReportedEventRaised(gmcKey, taskId, progressValue);

		    return EventAssignmentStatus.NotManaged;
		}

		private EventAssignmentStatus ComponentManager_GMCTimeConsumingTaskEndedEventRaised(string gmcKey, string taskId, object returnedObject)
		{
			if (this.GMCTimeConsumingTaskEndedEventRaised != null)
				return this.GMCTimeConsumingTaskEndedEventRaised(gmcKey, taskId, returnedObject);

		    return EventAssignmentStatus.NotManaged;
		}

		private EventAssignmentStatus ComponentManagerGMCErrorEventRaised(string gmcKey, object sender, Exception exception)
        {
			if (this.GMCErrorEventRaised != null)
				return this.GMCErrorEventRaised(gmcKey, sender, exception);

		    return EventAssignmentStatus.NotManaged;
		}

		/// <summary>
		/// An out parameter must be assigned on every path, hence the null first. When a handler
		/// exists, its result is discarded and Success is returned, with returnValue carrying
		/// whatever the last handler set.
		/// </summary>
		private EventAssignmentStatus ComponentManagerGMCEventRaised(string gmcKey, string eventKey, Dictionary<string, object> parameters, out object returnValue)
        {
			returnValue = null;

			if (this.GMCEventRaised == null)
                return EventAssignmentStatus.NotManaged;
			
			this.GMCEventRaised(gmcKey, eventKey, parameters, out returnValue);
			return EventAssignmentStatus.Success;
		}

        /// <summary>
        /// Loads the component's assembly, finds its configuration entry by name and instantiates
        /// it through GMReflectionHelper with arguments built for that name. Failures surface as
        /// BTException: one thrown by the component itself is rethrown as is, any other becomes
        /// LOADCOMPONENTFAILED, and an object that is not a GUIMasterComponent gives
        /// FAILEDCREATION.
        /// </summary>
        private CalraVia.GUIMasterComponent.GUIMasterComponent CreateGMComponent(GUIMasterControlModel ctrl, Dictionary<string, object> extraParams)
        {
            // try to load assembly
			this._componentManager.LoadAssembly(ctrl.Name, (BTResourceManager)Localizer.ResourceManager);

            // retrieve component
            Component cmp;
            this._componentManager.GetComponentByName(ctrl.Name, out cmp);

            // instantiate component (constructor params depends on component name)
			object gmComponent;
			Exception innerException;
			var result = GMReflectionHelper.LoadComponent(cmp.Name, cmp.NameSpace, this.CreateGMConstructorParameters(ctrl,extraParams), out gmComponent, out innerException, false);
            
			// if load fails, throw ex
			if (!result)
			{
				// Only a BTException inner error passes through unchanged; any other inner error
				// is replaced by a LOADCOMPONENTFAILED BTException that carries the component
				// name, and the inner error is not attached to it.
				if (innerException != null && innerException is BTException)
					throw innerException;

			    throw new BTException(CalraVia.Core.Events.ErrorCode.LOADCOMPONENTFAILED, cmp.Name);
			}
			// if the loaded object is not a component, throw ex
			if (!(gmComponent is CalraVia.GUIMasterComponent.GUIMasterComponent))
			    throw new BTException(CalraVia.Core.Events.ErrorCode.FAILEDCREATION, cmp.Name);

		    LogManager.Log("{0} loaded correctly ", cmp.Name);
		    var component = gmComponent as CalraVia.GUIMasterComponent.GUIMasterComponent;
		    // The key is the model name, so keys such as sdc or BackOffice used elsewhere in this
		    // class match the configuration names.
		    component.GMCKey = ctrl.Name;
			return component;
		}

		/// <summary>
		/// Maps each known component name to a positional argument array, whose order must match
		/// the component's constructor. Names are matched case-sensitively: BackOffice and
		/// Babelshark start with capitals. Only the sdc case reads extraParams, so the dictionaries
		/// given to CreateBackOffice and CreateBabelshark never reach constructor arguments.
		/// </summary>
		private object[] CreateGMConstructorParameters(GUIMasterControlModel ctrl, Dictionary<string, object> extraParams)
        {
		    switch (ctrl.Name)
            {
				// Mixes host values from _constructorParams, static AppAttributes values and
				// per-call values from extraParams. extraParams must hold basePath, workingFolder,
				// currentDeviceRM and sdcXmlFileName, as the public CreateSdcModule supplies.
				case "sdc":
					return new object[]
                    {
                        this._constructorParams["themeParser"],
                        AppAttributes.Brand,
                        AppAttributes.SoftwareFriendlyName,
                        extraParams["basePath"],
                        extraParams["workingFolder"],
                        extraParams["currentDeviceRM"],
                        extraParams["sdcXmlFileName"], 
                        this._constructorParams["language"],
                        this._constructorParams["textId"],
                        this._constructorParams["logLevel"],
                        this._constructorParams["logger"]
                    };
                // The seventh constructor argument is always null.
                case "upnpSearcher":
                    return new object[]
                    {
                        this._constructorParams["resManager"],
                        this._constructorParams["language"],
                        this._constructorParams["logPath"],
                        this._constructorParams["logLevel"],
                        this._constructorParams["basePath"],
                        this._constructorParams["themeParser"],
                        null,
                        this._constructorParams["UPNPSearcherConfigurationFile"]
                    };
                // The image path is combined here, unlike plantManager3. For example, basePath
                // C:\App and DeviceSelectorImageFolder Images give C:\App\Images. Both values must
                // be strings, or the casts throw InvalidCastException.
                case "plantManager":
                    return new object[]
                    {
                        this._constructorParams["language"],
                        this._constructorParams["themeParser"],
                        Path.Combine((string)this._constructorParams["basePath"], (string)this._constructorParams["DeviceSelectorImageFolder"])
                    };
		        // basePath and PlantManagerImageFolder are passed as separate arguments rather
		        // than combined.
		        case "plantManager3":
                    return new object[]
                    {
                        this._constructorParams["language"],
						this._constructorParams["themeParser"],
                        this._constructorParams["basePath"],
                        this._constructorParams["PlantManagerImageFolder"],
                        this._constructorParams["ColumnVisibilityFile"]
                    };
                case "validityManager":
                        return new object[]
                        {
							this._constructorParams["resManager"],
                            this._constructorParams["language"],
							this._constructorParams["logPath"],
							this._constructorParams["logLevel"],
                            this._constructorParams["themeParser"],
							this._constructorParams["dictOwnerIdDescriptionKey"]
                        };
                case "deviceSelector":
                    return new object[]
                    {
						this._constructorParams["language"],
						this._constructorParams["themeParser"],
                        this._constructorParams["DeviceSelectorCardSize"],
                        this._constructorParams["basePath"],
                        this._constructorParams["DeviceSelectorConfigurationFile"],
                        this._constructorParams["DeviceSelectorImageFolder"],
                        this._constructorParams["DeviceSelectorMostUsedFile"]
                    };
                case "keyOConfig":
                    return new object[]
                    {
                        this._constructorParams["language"],
						this._constructorParams["themeParser"],
                        this._constructorParams["basePath"],
                        this._constructorParams["keyOConfigImageFolder"],
                        this._constructorParams["KeyOConfigConfigurationFile"]
                    };
                case "projectView":
					return new object[]
                     {
						this._constructorParams["language"],
						this._constructorParams["themeParser"],
                        this._constructorParams["basePath"],
                        this._constructorParams["projectViewImageFolder"],
                     };
                // The connection string comes from the host dictionary, not from the parameters
                // given to CreateBackOffice.
                case "BackOffice":
                    return new object[]
                    {
                        this._constructorParams["language"],
                        this._constructorParams["themeParser"],
                        this._constructorParams["basePath"],
                        this._constructorParams["BackOfficeConnectionString"],
                    };
			// Babelshark's arguments come only from the host dictionary.
			case "Babelshark":
					return new object[]
					{
						this._constructorParams["language"],
						this._constructorParams["themeParser"],
						this._constructorParams["basePath"],
					};
                case "scsScanner":
                    return new object[]
                    {
                        this._constructorParams["language"],
                        this._constructorParams["themeParser"],
                        this._constructorParams["basePath"],
                        this._constructorParams["SCSScannerImageFolder"],
                        this._constructorParams["SCSScannerConfigurationFile"],
                    };                    
                // A name not listed above gets no argument array, only null.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Packs the per-call sdc values under the keys the sdc case reads, then rebuilds the
        /// module.
        /// </summary>
        public void CreateSdcModule(string basePath, string sdcXmlFileName, string workingFolder, TxtResourceManager currentDeviceRM, List<string> localizatorRegExps)
        {
            this.CreateSdcModule(new Dictionary<string, object>()
			{
				{"basePath", basePath},
				{"sdcXmlFileName", sdcXmlFileName},
				{"workingFolder", workingFolder},
				{"currentDeviceRM", currentDeviceRM},
			}, localizatorRegExps);
        }

        /// <summary>
        /// Replaces any existing sdc. The old one is disposed and its control removed before a new
        /// one is built, so this path keeps at most one sdc registered. LocalizationStrings is then
        /// set through the component manager under the sdc key.
        /// </summary>
        private void CreateSdcModule(Dictionary<string, object> sdcConstructorParameters, List<string> localizatorRegExps)
        {
            // On the first call there is no sdc yet; the result of the Dispose call is ignored.
            this.DisposeSdcModule();
            this.InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "sdc"), sdcConstructorParameters);
			this._componentManager.SetGMCProperty("sdc", "LocalizationStrings", localizatorRegExps);
        }

        /// <summary>
        /// DisposeBackOffice only hides the BackOffice control, so once a BackOffice component is
        /// registered, the IsComponentInList check stops another from being built and later calls
        /// only hide the existing control.
        /// </summary>
        public void CreateBackOffice(Dictionary<string, object> backOfficeConstructorParameters)
        {
            this.DisposeBackOffice();
            if (!this._componentManager.IsComponentInList("BackOffice"))
            {
                this.InitGMControl(this._guiMasterControlModels.Find(c => c.Name == "BackOffice"), backOfficeConstructorParameters);
            }
		}

	    /// <summary>
	    /// There is no dispose step before building; DisposeBabelshark unregisters the component
	    /// separately.
	    /// </summary>
	    public void CreateBabelshark(Dictionary<string, object> babelsharkConstructorExtraParameters)
	    {
            var ctrl = this._guiMasterControlModels.Find(c => c.Name == "Babelshark");
			this.InitGMControl(ctrl, babelsharkConstructorExtraParameters);
	    }

        /// <summary>
        /// Runs in this order: the component's own Dispose method is invoked through the manager
        /// while it is still registered under sdc, then it is removed from the manager, then its
        /// control is taken off the main form.
        /// </summary>
        public void DisposeSdcModule()
        {
            this.CallGMCMethod("sdc", "Dispose", null);
            this._componentManager.Remove("sdc");
            RemoveSdc();
        }

        /// <summary>
        /// Only hides the BackOffice control; the component stays registered with the component
        /// manager.
        /// </summary>
        public void DisposeBackOffice()
        {
            AppHelper.AppMainForm.SetGMCControlVisibilty("BackOffice", false);
        }

        public void ShowPanel(string key)
        {
            AppHelper.AppMainForm.ShowPanel(key);
        }

		/// <summary>
		/// Unregisters the component only; no control is removed from the main form here.
		/// </summary>
		public void DisposeBabelshark()
		{
            this._componentManager.Remove("Babelshark");
		}

        /// <summary>
        /// Adds the plantManager control to the main form with its configured Grafics, without
        /// checking either lookup result. InitAllComponents builds plantManager only for
        /// DeviceConfiguration; VC3Core builds plantManager3, which this method does not use.
        /// </summary>
        public void AddPlantManager()
        {
            UserControl pmControl;
            this._componentManager.GetWpfControlGUI("plantManager", out pmControl);
            
            Grafics pmGrafics;
            this._componentManager.GetGraficsConfiguration("plantManager", out pmGrafics);

            AppHelper.AppMainForm.AddGMCControl("plantManager", pmControl, pmGrafics);
        }

        /// <summary>
        /// Same pattern as AddPlantManager, for upnpSearcher, which InitAllComponents builds for
        /// DeviceConfiguration and VC3Core.
        /// </summary>
        public void AddSearcher()
        {
            UserControl searcherControl;
            this._componentManager.GetWpfControlGUI("upnpSearcher", out searcherControl);
            
            Grafics searcherGrafics;
			this._componentManager.GetGraficsConfiguration("upnpSearcher", out searcherGrafics);

            AppHelper.AppMainForm.AddGMCControl("upnpSearcher", searcherControl, searcherGrafics);
        }

        /// <summary>
        /// Same pattern as AddPlantManager, for deviceSelector, which InitAllComponents builds for
        /// DeviceConfiguration and VC3Core.
        /// </summary>
        public void AddSelector()
        {
            UserControl ctrl;
            this._componentManager.GetWpfControlGUI("deviceSelector", out ctrl);
            
            Grafics grafics;
			this._componentManager.GetGraficsConfiguration("deviceSelector", out grafics);

            AppHelper.AppMainForm.AddGMCControl("deviceSelector", ctrl, grafics);
        }

        /// <summary>
        /// The Remove methods only take the control off the main form; the components stay
        /// registered with the component manager.
        /// </summary>
        public void RemoveSearcher()
        {
            AppHelper.AppMainForm.RemoveGMCControl("upnpSearcher");
        }

        public void RemoveSelector()
        {
            AppHelper.AppMainForm.RemoveGMCControl("deviceSelector");
        }

        public void RemoveValidator()
        {
            AppHelper.AppMainForm.RemoveGMCControl("validityManager");
        }

        public void RemovePlantManager()
        {
            AppHelper.AppMainForm.RemoveGMCControl("plantManager");
        }

        /// <summary>
        /// Repeats the validity placement done at the end of Show; no placement call is made when
        /// the control lookup fails.
        /// </summary>
        public void AddValidator()
        {
            UserControl validityControl;
            Grafics grafics;
            var retValidity = _componentManager.GetWpfControlGUI("validityManager", out validityControl);
            _componentManager.GetGraficsConfiguration("validityManager", out grafics);
            if (retValidity == IncomingCallResult.Success)
                AppHelper.Controller.SetValidatorVisibility(GenericUtilities.IsValidatorVisible, "validityManager", validityControl, grafics);
        }

        public void SaveLayout()
        {
            AppHelper.AppMainForm.SaveLayout();
        }

        public void LoadLayout()
        {
            AppHelper.AppMainForm.LoadLayout();
        }

        /// <summary>
        /// Lock and Unlock and the other lock pairs below only forward to the main form; no lock
        /// count or state is kept in this class.
        /// </summary>
        public void Lock(bool isCursorHourglass)
        {
            AppHelper.AppMainForm.Lock(isCursorHourglass);
        }

        public void Unlock()
        {
            AppHelper.AppMainForm.Unlock();
        }

        public void LockMenu()
        {
            AppHelper.AppMainForm.LockMenu();
        }

        public void UnlockMenu()
        {
            AppHelper.AppMainForm.UnlockMenu();
        }

        public void LockConnectionManager()
        {
            AppHelper.AppMainForm.LockConnectionManager();
        }

        public void UnlockConnectionManager()
        {
            AppHelper.AppMainForm.UnlockConnectionManager();
        }

        public void PartialLockMenu(List<string> keys)
        {
            AppHelper.AppMainForm.PartialLockMenu(keys);
        }

        public void PartialUnlockMenu(List<string> keys)
        {
            AppHelper.AppMainForm.PartialUnlockMenu(keys);
        }

        /// <summary>
        /// Static because it only touches the static AppHelper main form.
        /// </summary>
        private static void RemoveSdc()
        {
            AppHelper.AppMainForm.RemoveGMCControl("sdc");
        }

        /// <summary>
        /// Returns the main form's answer unchanged.
        /// </summary>
        public bool SetMenu(string key)
        {
            return AppHelper.AppMainForm.SetMenu(key);
        }
        #region DELEGATES IMPLEMENTATIONS

        #endregion DELEGATE IMPLEMENTATIONS

        #endregion FUNCTIONS
    }
}
