namespace calravia.GUIMaster
{
	using Localization;
	using calravia.GUIMaster.Views;
	using calravia.GUIMaster.Utilities;

	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Globalization;
	using System.IO.Ports;
	using System.Text;
	using System.Windows.Forms;
	using System.Windows;
	using System.Threading;

	using CyneVex;
	using CalraVia.Core.Exceptions;
	using CalraVia.GUIMaster.Interfaces;
	using CalraVia.GUIMasterCommon;
	using CalraVia.GUIMasterCommon.Reflection;
	using CalraVia.GUIMasterComponent;
	using CalraVia.PlantDatabaseManager;
	using CalraVia.Core.ParametersManagement;

	/// <summary>
	/// Delegate to notify the gui that Language changed
	/// </summary>
	/// <param name="sender">
	/// A <see cref="Object"/>
	/// </param>
	/// <param name="newLanguage">
	/// A <see cref="System.String"/>
	/// </param>
	/// <returns>
	/// A <see cref="bool"/>
	/// </returns>
	public delegate bool GUIAskUserEventHandler(object sender, string newLanguage);

	/// <summary>
	/// Delegate to notify the gui that Application is closing
	/// </summary>
	/// <param name="sender">
	/// A <see cref="Object"/>
	/// </param>
	/// <param name="isProjectSaved">
	/// A <see cref="System.Boolean"/>
	/// </param>
	/// <returns>
	/// A <see cref="bool"/>
	///</returns>
	public delegate bool GUIClosedEventHandler(object sender, bool isProjectSaved);

	/// <summary>
	/// Delegate to notify the change of the application language
	/// </summary>
	/// <param name="sender">
	/// A <see cref="Object"/>
	/// </param>
	/// <param name="newLanguage">
	/// A <see cref="System.String"/>
	/// </param>
	/// <returns>
	/// A <see cref="bool"/>
	/// </returns>
	public delegate bool GUILanguageChangedEventHandler(object sender, string newLanguage);

	/// <summary>
	/// Delegate to handle the log of commands executed by the app controller
	/// </summary>
	/// <param name="sender">
	/// A <see cref="Object"/>
	/// </param>
	/// <param name="param">
	/// A <see cref="Object"/>
	/// </param>
	public delegate void GUICommandEventHandler(object sender, object param);

	/// <summary>
	/// Delegate to execute the check devices when import from MHZ, SDC or copy.
	/// </summary>
	/// <param name="devicesCodes">Codes of the devices to check</param>
	/// <returns>True if the check succeeded, false otherwise</returns>
	public delegate bool CheckDevicesEventHandler(List<string> devicesCodes);

	/// <summary>
	/// Delegate to launch Web Configurator on selected Device
	/// </summary>
	/// <param name="operation">
	/// A <see cref="System.String"/>
	/// </param>
	public delegate void VC3CoreExecuteRequiredEventHandler(string operation, List<string> operationVar);

	/// <summary>
	/// Delegate to check the external configuration software installation
	/// </summary>
	/// <param name="swName">External configuration software name</param>
	/// <returns>True if installed, false otherwise</returns>
	public delegate bool CheckSwInstallationEventHandler(string swName);

	/// <summary>
	/// Class to manage a contrller to control the main window form (GUIMaster)
	/// this class exposes a series of event handler to notify the GUI Main window
	/// form or other form that need to know the operation user has requested
	/// </summary>
	namespace Managers {
	internal class AppController
	{
		#region Constructors and Destructors

		/// <summary>
		/// Application controller constructor.
		/// </summary>
		private AppController(IGuiMasterUI mainForm,
							  StatusBarManager statusbarManager,
							  GuiMasterVisualMode visualMode,
							  string imagePath,
							  GUIMasterComponentManager componentManager)
		{
			// Store parameters
			this._imagePath = imagePath;
			this._mainForm = mainForm;
			this._visualMode = visualMode;
			this._componentManager = componentManager;
			this._statusbarManager = statusbarManager;

			// Get control to hold image
			this._nothingPanel = new NothingPanel();
			this._nothingPanel.Dock = DockStyle.Fill;
			if (!string.IsNullOrEmpty(this._imagePath))
			{
				this._nothingPanel.SetImage(this._imagePath);
			}

			// Build gui
			this.BuildGUI();
		}

		#endregion

		#region Delegates and Events

		/// <summary>
		/// Event to ask user confirmation for language changed.
		/// </summary>
		internal event GUIAskUserEventHandler ConfirmLanguageChangedRequested;

		/// <summary>
		/// Event to ask user confirmation for close the application.
		/// </summary>
		internal event GUIClosedEventHandler MainFormClosed;

		/// <summary>
		/// Event to signal that the language changed.
		/// </summary>
		internal event GUILanguageChangedEventHandler LanguageChanged;

		/// <summary>
		/// Event to call initial menu.
		/// </summary>
		internal event GUICommandEventHandler InitialMenuMatricialRequested;

		/// <summary>
		/// Event to sognal the new project request.
		/// </summary>
		internal event GUICommandEventHandler NewProjectRequested;

		/// <summary>
		/// Event to sognal the save project request.
		/// </summary>
		internal event GUICommandEventHandler SaveProjectRequested;
		
		/// <summary>
		/// Event to sognal the open project request.
		/// </summary>
		internal event GUICommandEventHandler OpenProjectRequested;

		/// <summary>
		/// Event to show the app info.
		/// </summary>
		internal event GUICommandEventHandler AppInfoRequested;

		/// <summary>
		/// Event to show the supported GUIMaster versions.
		/// </summary>
		internal event GUICommandEventHandler ShowSupportedVersionsRequested;
		
		/// <summary>
		/// Event to upload.
		/// </summary>
		internal event GUICommandEventHandler UploadRequested;

		/// <summary>
		/// Event to download.
		/// </summary>
		internal event GUICommandEventHandler DownloadRequested;

		/// <summary>
		/// Event to update Firmware.
		/// </summary>
		internal event GUICommandEventHandler UpdateFirmwareRequested;
		
		/// <summary>
		/// Event to request device info.
		/// </summary>
		internal event GUICommandEventHandler DeviceInfoRequested;

		/// <summary>
		/// Event to import.
		/// </summary>
		internal event GUICommandEventHandler ImportRequested;

		/// <summary>
		/// Event to CSV export.
		/// </summary>
		internal event GUICommandEventHandler CSVExportRequested;

		/// <summary>
		/// Event to new plant request.
		/// </summary>
		internal event GUICommandEventHandler NewPlantRequested;
		
		/// <summary>
		/// Event to open plant request.
		/// </summary>
		internal event GUICommandEventHandler OpenPlantRequested;
		
		/// <summary> 
		/// Event to save plant request.
		/// </summary>
		internal event GUICommandEventHandler SavePlantRequested;

		/// <summary>
		/// Event to configure device request.
		/// </summary>
		internal event GUICommandEventHandler ConfigureDeviceRequested;

		/// <summary>
		/// Event to remove device request.
		/// </summary>
		internal event GUICommandEventHandler RemoveDeviceRequested;

		/// <summary>
		/// Event to export device request.
		/// </summary>
		internal event GUICommandEventHandler ExportDeviceRequested;

		/// <summary>
		/// Event to import device request.
		/// </summary>
		internal event GUICommandEventHandler ImportDeviceRequested;

		/// <summary>
		/// Event to copy request.
		/// </summary>
		internal event GUICommandEventHandler CopyRequested;

		/// <summary>
		/// Event to paste request.
		/// </summary>
		internal event GUICommandEventHandler PasteRequested;

		/// <summary>
		/// Event to abort request.
		/// </summary>
		internal event GUICommandEventHandler AbortRequested;

		/// <summary>
		/// Event to show the address book.
		/// </summary>
		internal event GUICommandEventHandler ShowAddressBookRequested;

		/// <summary>
		/// Event to download software configuration.
		/// </summary>
		internal event GUICommandEventHandler DownloadConfigSwRequested;

		/// <summary>
		/// Event to launch software configuration.
		/// </summary>
		internal event GUICommandEventHandler LaunchConfigSwRequested;

		/// <summary>
		/// Event to check devices plant import.
		/// </summary>
		internal event CheckDevicesEventHandler CheckDevicesRequested;

		/// <summary>
		/// Event to notify Add Devices to PlantManager.
		/// </summary>
		internal event GUICommandEventHandler AddDevicesRequested;

		/// <summary>
		/// Event to notify Show Back Office.
		/// </summary>
		internal event GUICommandEventHandler ShowBackOfficeRequested;

		/// <summary>
		/// Event to notify Hide Back Office.
		/// </summary>
		internal event GUICommandEventHandler HideBackOfficeRequested;

		/// <summary>
		/// Event to notify check updates operation to execute.
		/// </summary>
		internal event GUICommandEventHandler CheckUpdatesRequested;

		/// <summary>
		/// Event to notify the MHZ import operation to execute.
		/// </summary>
		internal event GUICommandEventHandler MhzImportRequested;

		/// <summary>
		/// Event to notify the import SDC operation to execute.
		/// </summary>
		internal event GUICommandEventHandler MhzImportSDCRequested;

		/// <summary>
		/// Event to notify the MHZ export operation to execute.
		/// </summary>
		internal event GUICommandEventHandler MhzExportRequested;

		/// <summary>
		/// Event to change device to plant.
		/// </summary>
		internal event GUICommandEventHandler ChangeDeviceRequested;

		/// <summary>
		/// Event to initialize monitoring operation.
		/// </summary>
		internal event GUICommandEventHandler BeginMonitoringRequested;

		/// <summary>
		/// Event to stop monitoring operation.
		/// </summary>
		internal event GUICommandEventHandler StopMonitoringRequested;

		/// <summary>
		/// Event to execute test: Selection and run selected operation.
		/// </summary>
		internal event GUICommandEventHandler TestSelectionAndRunSelected;

		/// <summary>
		/// Event to activate logging.
		/// </summary>
		internal event GUICommandEventHandler ActivateLoggingRequested;

		/// <summary>
		/// Event to print plant view to file request.
		/// </summary>
		internal event GUICommandEventHandler PrintToFileRequested;

		/// <summary>
		/// Event to select nodes to show operation.
		/// </summary>
		internal event GUICommandEventHandler NodesVisibilitySelectionRequested;

		/// <summary>
		/// Event to launch Web Configurator.
		/// </summary>
		internal event VC3CoreExecuteRequiredEventHandler VC3CoreExecuteRequired;

		/// <summary>
		/// Event to check external SW installation.
		/// </summary>
		internal event CheckSwInstallationEventHandler CheckSwInstallationRequired;

		#endregion

		#region Fields

		/// <summary>
		/// Lock object for the singleton.
		/// </summary>
		private static readonly object _lockObj = new object();

		private readonly IGuiMasterUI _mainForm;
		private readonly GUIMasterComponentManager _componentManager;
		private readonly StatusBarManager _statusbarManager;
		private readonly NothingPanel _nothingPanel;
		private readonly string _imagePath;

		private ProjectStatus _projectStatus;

		/// <summary>
		/// Singleton object.
		/// </summary>
		private static AppController _instance;

		internal static bool IsOpeningProject;

		#endregion

		#region Properties

		/// <summary>
		/// Visualization mode.
		/// </summary>
		private readonly GuiMasterVisualMode _visualMode;

		#endregion

		#region Methods

		/// <summary>
		/// Singleton AppController.
		/// </summary>
		internal static AppController GetInstance(IGuiMasterUI mainForm,
												  StatusBarManager statusbarManager,
												  GuiMasterVisualMode visualMode,
												  string imagePath,
												  GUIMasterComponentManager componentManager)
		{
			return _instance ?? (_instance = new AppController(mainForm,
															   statusbarManager,
															   visualMode,
															   imagePath,
															   componentManager));
		}

		/// <summary>
		/// AppController Release.
		/// </summary>
		internal static void ReleaseInstance()
		{
			lock (_lockObj)
			{
				_instance = null;
			}
		}

		/// <summary>
		/// Function to call initial menu matricial view.
		/// </summary>
		internal void CallInitialMenuMatricial()
		{
			if (this.InitialMenuMatricialRequested != null)
			{
				this.InitialMenuMatricialRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call new project.
		/// </summary>
		internal void NewProject()
		{
			if (this.NewProjectRequested != null)
			{
				this.NewProjectRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call save project.
		/// </summary>
		internal void SaveProject(bool isSaveAs)
		{
			if (this.SaveProjectRequested != null)
			{
				this.SaveProjectRequested(this, isSaveAs);
			}			
		}

		/// <summary>
		/// Function to call open project.
		/// </summary>
		internal void OpenProject()
		{
			if (this.OpenProjectRequested != null)
			{
				this.OpenProjectRequested(this, null);
			}
		}
		
		/// <summary>
		/// Function to show the app info.
		/// </summary>
		internal void ShowAppInfo()
		{
			if (this.AppInfoRequested != null)
			{
				this.AppInfoRequested(this, null);
			}
		}

		/// <summary>
		/// Function to show the supported versions.
		/// </summary>
		internal void ShowSupportedVersions()
		{
			if (this.ShowSupportedVersionsRequested != null)
			{
				this.ShowSupportedVersionsRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call check updates.
		/// </summary>
		internal void CheckUpdates()
		{
			if (this.CheckUpdatesRequested != null)
			{
				this.CheckUpdatesRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call upload.
		/// </summary>
		internal void DoUpload()
		{
			if (this.UploadRequested != null)
			{
				this.UploadRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call download.
		/// </summary>
		internal void DoDownload()
		{
			if (this.DownloadRequested != null)
			{
				this.DownloadRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call Update Firmware.
		/// </summary>
		internal void DoUpdateFirmware()
		{
			if (this.UpdateFirmwareRequested != null)
			{
				this.UpdateFirmwareRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call request device info.
		/// </summary>
		internal void DoRequestDeviceInfo()
		{
			if (this.DeviceInfoRequested != null)
			{
				this.DeviceInfoRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call csv export.
		/// </summary>
		internal void DoCSVExport()
		{
			if (this.CSVExportRequested != null)
			{
				this.CSVExportRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call the MHZ import.
		/// </summary>
		internal void MhzImport()
		{
			if (this.MhzImportRequested != null)
			{
				this.MhzImportRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call the SDC import.
		/// </summary>
		internal void MhzImportSDC()
		{
			if (this.MhzImportSDCRequested != null)
			{
				this.MhzImportSDCRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call the MHZ export.
		/// </summary>
		internal void MhzExport()
		{
			if (this.MhzExportRequested != null)
			{
				this.MhzExportRequested(this, null);
			}
		}
		
		/// <summary>
		/// Function to call the Web Configurator.
		/// </summary>
		/// <param name="operation">Operation name</param>
		/// <param name="operationVar">Operation variables</param>
		internal void ConnManagerExecuteRequired(string operation, List<string> operationVar)
		{
			if (this.VC3CoreExecuteRequired != null)
			{
				this.VC3CoreExecuteRequired(operation, operationVar);
			}
		}

		/// <summary>
		/// Function to import.
		/// </summary>
		internal void Import()
		{
			/* Import file selection */
			string filter = Localizer.GetString("mhzFileFilter");
			if (filter.Contains("NOSTRING"))
			{
				filter = "*.MHZ|*.MHZ";
			}

			OpenFileDialog ofd = new OpenFileDialog
			{
				Filter = filter
			};

			// Check if it was selected a valid file
			DialogResult res = ofd.ShowDialog();
			if (res != DialogResult.OK)
			{
				// Do nothing because no file is selected
				return;
			}

			string fileName = ofd.FileName;

			// Confirm operation
			string caption = Localizer.GetString("confirmDataImportCaption");
			string text = Localizer.GetString("confirmDataImportText");

			res = System.Windows.Forms.MessageBox.Show(null, text, caption, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning);

			// Check user confirmation
			if (res != DialogResult.OK)
			{
				return;
			}

			/* Start import and notify the operation */
			if (this.ImportRequested != null)
			{
				this.ImportRequested(this, fileName);
			}
		}

		/// <summary>
		/// Function to call new plant.
		/// </summary>
		public void NewPlant()
		{
			if (this.NewPlantRequested != null)
			{
				this.NewPlantRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call open plant.
		/// </summary>
		public void OpenPlant()
		{
			if (this.OpenPlantRequested != null)
			{
				this.OpenPlantRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call save plant.
		/// </summary>
		public void SavePlant(bool isSaveAs)
		{
			if (this.SavePlantRequested != null)
			{
				this.SavePlantRequested(this, isSaveAs);
			}
		}

		/// <summary>
		/// Function to call select all in PlantManager.
		/// </summary>
		public void PMSelectAll(bool select)
		{
			if (this._componentManager.IsComponentInList(this.GetCurrentPlantManagerKey()))
			{
				this._componentManager.CallGMCMethod(
					this.GetCurrentPlantManagerKey(),
					"SelectAll",
					new Dictionary<string, object>() { { "select", select } });
			}
		}

		/// <summary>
		/// Function to remove all devices.
		/// </summary>
		public void PMRemoveAll()
		{
			if (this._componentManager.IsComponentInList(this.GetCurrentPlantManagerKey()))
			{
				this._componentManager.CallGMCMethod(
					this.GetCurrentPlantManagerKey(),
					"RemoveAllDevice",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to remove selected devices.
		/// </summary>
		public void PMRemoveSelected()
		{
			if (this._componentManager.IsComponentInList(this.GetCurrentPlantManagerKey()))
			{
				this._componentManager.CallGMCMethod(
					this.GetCurrentPlantManagerKey(),
					"RemoveSelectedDevices",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to send configuration on selected devices.
		/// </summary>
		public void PMDoSendConfigOnSelectedDevices()
		{
			if (this._componentManager.IsComponentInList("plantManager3"))
			{
				this._componentManager.CallGMCMethod(
					"plantManager3",
					"doSendConfigOnSelectedDevices",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to send button configuration on selected devices.
		/// </summary>
		public void PMDoSendConfigBtnOnSelectedDevices()
		{
			if (this._componentManager.IsComponentInList("plantManager3"))
			{
				this._componentManager.CallGMCMethod(
					"plantManager3",
					"doSendConfigBtnOnSelectedDevices",
					new Dictionary<string, object>());
			}
		}
		
		/// <summary>
		/// Function to do diagnosis on selected devices.
		/// </summary>
		public void PMDoDiagnosisOnSelectedDevices()
		{
			if (this._componentManager.IsComponentInList("plantManager3"))
			{
				this._componentManager.CallGMCMethod(
					"plantManager3",
					"doDiagnosisOnSelectedDevices",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to do button diagnosis on selected devices.
		/// </summary>
		public void PMDoDiagnosisBtnOnSelectedDevices()
		{
			if (this._componentManager.IsComponentInList("plantManager3"))
			{
				this._componentManager.CallGMCMethod(
					"plantManager3",
					"doDiagnosisBtnOnSelectedDevices",
					new Dictionary<string, object>());
			}
		}
		
		/// <summary>
		/// Function to test actuator on selected devices.
		/// </summary>
		public void PMDoTestActuatorOnSelectedDevices()
		{
			if (this._componentManager.IsComponentInList("plantManager3"))
			{
				this._componentManager.CallGMCMethod(
					"plantManager3",
					"doTestActuatorOnSelectedDevices",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to show Rooms dialog.
		/// </summary>
		public void KOShowRoomsWindow()
		{
			if (this._componentManager.IsComponentInList("keyOConfig"))
			{
				this._componentManager.CallGMCMethod(
					"keyOConfig",
					"ShowRoomsWindow",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to show SetRoom dialog.
		/// </summary>
		public void KOShowSetRoomWindow()
		{
			if (this._componentManager.IsComponentInList("keyOConfig"))
			{
				this._componentManager.CallGMCMethod(
					"keyOConfig",
					"SetRoom",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to save changes on Key ioT.
		/// </summary>
		public void KOSaveChanges()
		{
			if (this._componentManager.IsComponentInList("keyOConfig"))
			{
				this._componentManager.CallGMCMethod(
					"keyOConfig",
					"Save",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to undo changes on Key ioT.
		/// </summary>
		public void KOUndoChanges()
		{
			if (this._componentManager.IsComponentInList("keyOConfig"))
			{
				this._componentManager.CallGMCMethod(
					"keyOConfig",
					"UndoChange",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to scan plant.
		/// </summary>
		public void SCSScanPlant()
		{
			if (this._componentManager.IsComponentInList("scsScanner"))
			{
				this._componentManager.CallGMCMethod(
					"scsScanner",
					"SCSScannerScanPlant",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to scan automation.
		/// </summary>
		public void SCSScanAutomation()
		{
			if (this._componentManager.IsComponentInList("scsScanner"))
			{
				this._componentManager.CallGMCMethod(
					"scsScanner",
					"SCSScannerScanAutomation",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to scan automation buttons.
		/// </summary>
		public void SCSScanAutomationBtn()
		{
			if (this._componentManager.IsComponentInList("scsScanner"))
			{
				this._componentManager.CallGMCMethod(
					"scsScanner",
					"SCSScannerScanAutomationBtn",
					new Dictionary<string, object>());
			}
		}
		
		/// <summary>
		/// Function to scan thermoregulation.
		/// </summary>
		public void SCSScanThermoregulation()
		{
			if (this._componentManager.IsComponentInList("scsScanner"))
			{
				this._componentManager.CallGMCMethod(
					"scsScanner",
					"SCSScannerScanThermoregulation",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to scan thermoregulation buttons.
		/// </summary>
		public void SCSScanThermoregulationBtn()
		{
			if (this._componentManager.IsComponentInList("scsScanner"))
			{
				this._componentManager.CallGMCMethod(
					"scsScanner",
					"SCSScannerScanThermoregulationBtn",
					new Dictionary<string, object>());
			}
		}
		
		/// <summary>
		/// Function to import devices.
		/// </summary>
		public void SCSImportDevices()
		{
			if (this._componentManager.IsComponentInList("scsScanner"))
			{
				this._componentManager.CallGMCMethod(
					"scsScanner",
					"SCSScannerImportDevices",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to compare scanned plant with current plant.
		/// </summary>
		public void SCSCompare()
		{
			if (this._componentManager.IsComponentInList("scsScanner"))
			{
				this._componentManager.CallGMCMethod(
					"scsScanner",
					"SCSScannerCompare",
					new Dictionary<string, object>());
			}
		}
		
		/// <summary>
		/// Function to start NetworkSearch of XML device via UPnP.
		/// </summary>
		public void UPNPStartNetworkSearch()
		{
			if (this._componentManager.IsComponentInList("upnpSearcher"))
			{
				this._componentManager.CallGMCMethod(
					"upnpSearcher",
					"NetworkSearch",
					null);
			}
		}

		/// <summary>
		/// Function to call abort.
		/// </summary>
		public void DoAbort()
		{
			if (this.AbortRequested != null)
			{
				this.AbortRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call remove devices.
		/// </summary>
		public void RemoveDevices()
		{
			if (this.RemoveDeviceRequested != null)
			{
				this.RemoveDeviceRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call export devices in txt.
		/// </summary>
		public void ExportDevice()
		{
			if (this.ExportDeviceRequested != null)
			{
				this.ExportDeviceRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call import devices from txt.
		/// </summary>
		public void ImportDevice()
		{
			AppController.IsOpeningProject = true;
			if (this.ImportDeviceRequested != null)
			{
				this.ImportDeviceRequested(this, null);
			}
			AppController.IsOpeningProject = false;
		}

		/// <summary>
		/// Function to call change device.
		/// </summary>
		public void ChangeDevice()
		{
			if (this.ChangeDeviceRequested != null)
			{
				this.ChangeDeviceRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call test.
		/// </summary>
		public void ExecuteTest()
		{
			if (this.TestSelectionAndRunSelected != null)
			{
				this.TestSelectionAndRunSelected(this, null);
			}
		}

		/// <summary>
		/// Function to call NodesVisibilitySelection.
		/// </summary>
		public void NodesVisibilitySelection()
		{
			if (this.NodesVisibilitySelectionRequested != null)
			{
				this.NodesVisibilitySelectionRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call AddActivateLoggingRequested.
		/// </summary>
		public void ActivateLogging(bool active)
		{
			if (this.ActivateLoggingRequested != null)
			{
				this.ActivateLoggingRequested(this, active);
			}
		}

		/// <summary>
		/// Function to call print to file.
		/// </summary>
		public void PrintToFile()
		{
			if (this.PrintToFileRequested != null)
			{
				this.PrintToFileRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call beginMonitoring.
		/// </summary>
		public void BeginMonitoring()
		{
			if (this.BeginMonitoringRequested != null)
			{
				this.BeginMonitoringRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call stopMonitoring.
		/// </summary>
		public void StopMonitoring()
		{
			if (this.StopMonitoringRequested != null)
			{
				this.StopMonitoringRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call addressbook.
		/// </summary>
		public void ShowAddressBook()
		{
			if (this.ShowAddressBookRequested != null)
			{
				this.ShowAddressBookRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call download configuration tool.
		/// </summary>
		public void DownloadConfigSw()
		{
			if (this.DownloadConfigSwRequested != null)
			{
				this.DownloadConfigSwRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call launch configuration tool.
		/// </summary>
		public void LaunchConfigSw()
		{
			if (this.LaunchConfigSwRequested != null)
			{
				this.LaunchConfigSwRequested(this, null);
			}
		}

		/// <summary>
		/// Function to toggle the DeviceSelector view.
		/// </summary>
		public void DSToggleView()
		{
			if (this._componentManager.IsComponentInList("deviceSelector"))
			{
				this._componentManager.CallGMCMethod(
					"deviceSelector",
					"ToggleView",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to order by most used the DeviceSelector view.
		/// </summary>
		public void DSOrderByMostUsed()
		{
			if (this._componentManager.IsComponentInList("deviceSelector"))
			{
				this._componentManager.CallGMCMethod(
					"deviceSelector",
					"OrderByMostUsed",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to add bus on current selected device tree node.
		/// </summary>
		public void PVNewBus()
		{
			if (this._componentManager.IsComponentInList("projectView"))
			{
				this._componentManager.CallGMCMethod(
					"projectView",
					"addBus",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to rename bus on current selected device tree node.
		/// </summary>
		public void PVRenameBus()
		{
			if (this._componentManager.IsComponentInList("projectView"))
			{
				this._componentManager.CallGMCMethod(
					"projectView",
					"renameBus",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to delete bus on current selected device tree node.
		/// </summary>
		public void PVDeleteBus()
		{
			if (this._componentManager.IsComponentInList("projectView"))
			{
				this._componentManager.CallGMCMethod(
					"projectView",
					"deleteBus",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to add system on current selected device tree node.
		/// </summary>
		public void PVNewSystem()
		{
			if (this._componentManager.IsComponentInList("projectView"))
			{
				this._componentManager.CallGMCMethod(
					"projectView",
					"addSystem",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to rename system on current selected device tree node.
		/// </summary>
		public void PVRenameSystem()
		{
			if (this._componentManager.IsComponentInList("projectView"))
			{
				this._componentManager.CallGMCMethod(
					"projectView",
					"renameSystem",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to delete system on current selected device tree node.
		/// </summary>
		public void PVDeleteSystem()
		{
			if (this._componentManager.IsComponentInList("projectView"))
			{
				this._componentManager.CallGMCMethod(
					"projectView",
					"deleteSystem",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to change configuration in Key ioT.
		/// </summary>
		public void KOChangeConfig()
		{
			if (this._componentManager.IsComponentInList("keyOConfig"))
			{
				this._componentManager.CallGMCMethod(
					"keyOConfig",
					"ChangeConfigMode",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// Function to call ConfigureDevice.
		/// </summary>
		public void ConfigureDevice()
		{
			this.DoConfigureDevice();
		}

		/// <summary>
		/// Function to call ConfigureDevice.
		/// </summary>
		private void DoConfigureDevice()
		{
			if (this.ConfigureDeviceRequested != null)
			{
				this.ConfigureDeviceRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call copy.
		/// </summary>
		public void Copy()
		{
			if (this.CopyRequested != null)
			{
				this.CopyRequested(this, null);
			}
		}

		/// <summary>
		/// Function to call paste.
		/// </summary>
		public void Paste()
		{
			if (this.PasteRequested != null)
			{
				this.PasteRequested(this, null);
			}
		}

		/// <summary>
		/// Add Back Office GUI to graphics.
		/// </summary>
		internal void AddBackOfficeToGraphics()
		{
			try
			{
				if (this._componentManager.IsComponentInList("BackOffice"))
				{
					System.Windows.Controls.UserControl boGUI;
					this._componentManager.GetWpfControlGUI("BackOffice", out boGUI);

					Grafics grafics;
					this._componentManager.GetGraficsConfiguration("BackOffice", out grafics);

					this._mainForm.AddGMCControl("BackOffice", boGUI, grafics);
					this._mainForm.SetGMCControlVisibilty("BackOffice", true);
				}
			}
			catch (Exception e)
			{
				throw (e is BTException) ? e : new BTException(Localizer.GetString("err.UnableSetBackOffice"));
			}
		}

		/// <summary>
		/// Show Babelshark GUI to graphics.		
		/// </summary>
		internal void ShowBabelsharkModule()
		{
			try
			{
				if (this._componentManager.IsComponentInList("Babelshark"))
				{
					System.Windows.Controls.UserControl boGUI;
					this._componentManager.GetWpfControlGUI("Babelshark", out boGUI);

					Grafics grafics;
					this._componentManager.GetGraficsConfiguration("Babelshark", out grafics);

					this._mainForm.AddGMCControl("Babelshark", boGUI, grafics);
				}
			}
			catch (Exception e)
			{
				throw (e is BTException) ? e : new BTException(Localizer.GetString("err.UnableSetBSModule"));
			}
		}

		/// <summary>
		/// Function to set the ModBus nodes list on GUI
		/// </summary>
		/// <param name="modBusNodes">Current project ModBus nodes</param>
		internal void SetModBusNodeList(List<GenericTreeItem> modBusNodes)
		{
		}

		/// <summary>
		/// Function to set the status of the project.
		/// </summary>
		/// <param name="projectStatus">
		/// A <see cref="ProjectStatus"/>
		/// </param>
		internal void SetProjectStatus(ProjectStatus projectStatus)
		{
			this._projectStatus = projectStatus;
			this._statusbarManager.UpdateStatusBar(projectStatus, null);
		}

		/// <summary>
		/// Function to set the validity icon visibility in the status bar
		/// </summary>
		/// <param name="isProjectValid">
		/// A <see cref="System.Bool"/>
		/// </param>
		internal void SetProjectValidity(bool isProjectValid)
		{
			this._statusbarManager.SafeUpdateValidityIcon(isProjectValid);
		}

		/// <summary>
		/// Function to set file name in the title ara of the form
		/// </summary>
		/// <param name="fileName">
		/// A <see cref="System.String"/>
		/// </param>
		internal void SetFileName(string fileName)
		{
			this._statusbarManager.UpdateStatusBar(ProjectStatus.Unknown, fileName);
		}

		/// <summary>
		/// Function to start the rotation of BT status icon logo
		/// </summary>
		internal void StartRotatingBar()
		{
			this._statusbarManager.SafeStartRotatingBar();
		}

		/// <summary>
		/// Function to stop the rotation 
		/// </summary>
		internal void StopRotatingBar()
		{
			this._statusbarManager.SafeStopRotatingBar();
		}

		/// <summary>
		/// Function to stop a task.
		/// </summary>
		internal void StopProgressWait()
		{
			this._statusbarManager.SafeStopProgressWait();
		}

		/// <summary>
		/// Function to start a task with maximum value.
		/// </summary>
		internal void StartProgressWait(int maxValue)
		{
			this._statusbarManager.SafeStartProgressWait(maxValue);
		}

		/// <summary>
		/// Function to update progress state
		/// </summary>
		internal void ReportProgress(int prgValue)
		{
			this._statusbarManager.SafeReportProgress(prgValue);
		}

		/// <summary>
		/// Function to update progress text
		/// </summary>
		public void ShowProgressText(string value, string optionalText)
		{
			this._statusbarManager.SafeShowProgressText(value, optionalText);
		}

		/// <summary>
		/// Function to update prorgess state and text
		/// </summary>
		public void ReportProgressText(string value, string optionalText, bool showMaxValue)
		{
			this._statusbarManager.SafeReportProgressText(value, optionalText, showMaxValue);
		}

		/// <summary>
		/// Function to hide progress text
		/// </summary>
		public void HideProgressText()
		{
			this._statusbarManager.SafeHideProgressText();
		}
		
		/// <summary>
		/// Function to close application.
		/// </summary>
		internal void Exit()
		{
			this._mainForm.GetWindow.Close();
		}

		/// <summary>
		/// Function to call application
		/// </summary>
		/// <param name="doAskSaving">
		/// A <see cref="System.Boolean"/>
		/// </param>
		/// <returns>
		/// A <see cref="bool"/>
		/// </returns>
		internal bool Exit(bool doAskSaving)
		{
			if (!GenericUtilities.AskUserCloseApp())
			{
				return false;
			}

			// Check project modified and user confirmation
			bool isProjectSaved = false;
			if (doAskSaving && this.IsProjectModified())
			{
				// Ask user for confirmation
				MessageBoxResult res = 
				System.Windows.MessageBox.Show(Localizer.GetString("mainForm.message.confirmSave"), 
				AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                 MessageBoxButton.YesNoCancel, 
                 MessageBoxImage.Warning);
				if (res == MessageBoxResult.Cancel)
				{
					return false;
				}

				// Check user response
				isProjectSaved = (res == MessageBoxResult.Yes);
			}

			// Notify exit
			return (this.MainFormClosed == null) ||
				   this.MainFormClosed(this, isProjectSaved);
		}

		/// <summary>
		///  Function to set UI application language.
		/// </summary>
		internal bool SetLanguage(string languageCode)
		{
			// Set UI cultureInfo
			Thread.CurrentThread.CurrentUICulture = GenericUtilities.GetCulture(
				languageCode.Replace('_', '-'));


			CultureInfo ci = Thread.CurrentThread.CurrentUICulture;

			GenericUtilities.ThemeParser.RightToLeft = (object)ci == GenericUtilities.CultureHT["ar"];

			// Set Application language
			GenericUtilities.AppLanguage = languageCode.Replace('-', '_');
			GenericUtilities.InitResourceManager();

			// Update application language in status bar
			this._statusbarManager.SafeSetLanguageId();

			// Ask user confirmation
			if ((this.LanguageChanged != null) &&
				(this.LanguageChanged(this, languageCode.Replace('-', '_')) == false))
			{
				return false;
			}

			// Refresh UI to apply RightToLeft change
			if (AppHelper.AppMainForm != null)
			{
				GenericUtilities.ThemeParser.ApplyTheme((object)AppHelper.AppMainForm);
			}

			// Notify the change in the ini file
			IniFileManager.SetLanguage(languageCode.Replace('-', '_'));

			return true;
		}
		
		/// <summary>
		/// Function to build workspace grafics.
		/// </summary>
		private void BuildGUI()
		{
			// Check visualization mode
			if (this._visualMode == GuiMasterVisualMode.Validator)
			{
				// Set NothingPanel visible
				this.SetNothingPanelVisible();
				return;
			}

			// Check if trove SDC GMC and set TabIndex two configure plant
			if (this._componentManager.IsComponentInList("sdc"))
			{
				this._componentManager.CallGMCMethod("sdc", "GUIControlTabIndex", new Dictionary<string, object>() { { "index", 0 } });
			}

			this._componentManager.CallGMCMethod("validityManager", "GUIControlTabIndex", new Dictionary<string, object>() { { "index", 1 } });


            System.Windows.Controls.UserControl wpfGUI;
			UserControl formGUI;

			// Add all GMC registered GUI User Controls
			foreach (var gmc in this._componentManager.ComponentList)
			{
				formGUI = null;

				// Get Control
				this._componentManager.GetWpfControlGUI(gmc.GMCKey, out wpfGUI);
				if (wpfGUI == null)
				{
					this._componentManager.GetWFormsControlGUI(gmc.GMCKey, out formGUI);
				}

				// Extract info
				Grafics grafConfig;
				this._componentManager.GetGraficsConfiguration(gmc.GMCKey, out grafConfig);

				// Add control
				if (wpfGUI == null)
				{
					this._mainForm.AddGMCControl(gmc.GMCKey, formGUI, grafConfig);
				}
				else
				{
					this._mainForm.AddGMCControl(gmc.GMCKey, wpfGUI, grafConfig);
				}
			}
		}

		/// <summary>
		/// Function to evaluate if the current project has been modified
		/// </summary>
		/// <returns>
		/// A <see cref="System.Boolean"/>
		/// </returns>
		private bool IsProjectModified()
		{
			return (0 != (this._projectStatus & ProjectStatus.Dirty));
		}
		
		/// <summary>
		/// Function to set the component used to configure plant visible.
		/// </summary>
		internal void SetSDCVisible()
		{
			try
			{
				// Trova il componente utilizzato per la configurazione dell'impianto nella lista
				// dei componenti GUIMasterGUIComponent e lo aggiunge alla finestra principale
				// Visualizza la finestra contenente il componente dedicato alla configurazione dell'impianto
				if (this._componentManager.IsComponentInList("sdc"))
				{
					System.Windows.Controls.UserControl sdcGUI;
					this._componentManager.GetWpfControlGUI("sdc", out sdcGUI);

					Grafics grafics;
					this._componentManager.GetGraficsConfiguration("sdc", out grafics);

					this._mainForm.AddGMCControl("sdc", sdcGUI, grafics);
				}
			}
			catch (BTException)
			{
				throw;
			}
			catch (Exception)
			{
				throw new BTException(Localizer.GetString("err.UnableSetSdcModule"));
			}
		}
		
		/// <summary>
		/// Function to set nothing panel visible.
		/// </summary>
		internal void SetNothingPanelVisible()
		{
			GenericUtilities.ThemeParser.ApplyTheme((Control)this._nothingPanel);
			this._mainForm.AddGMCControl("nothing", this._nothingPanel, new Grafics("nothing", Anchorages.Fill, string.Empty, 0d));
		}

		/// <summary>
		/// Function to set the visibility of some component.
		/// </summary>
		internal void SetValidatorVisibility(bool isValidatorVisible, string gmcKey, object control, Grafics graficConfig)
		{
			if (isValidatorVisible)
			{
				this._mainForm.AddGMCControl(gmcKey, control, graficConfig);
			}
			else
			{
				this._mainForm.RemoveGMCControl(gmcKey);
			}
		}

		/// <summary>
		/// Function to manage plant menu items states
		/// </summary>
		/// <param name="deviceNumberInPlant">number of device in database</param>
		internal void ChangePlantMenuItemStates(int deviceNumberInPlant)
		{
			if (deviceNumberInPlant == 0)
			{
				this._mainForm.ChangeMenuItemState("selectAll", false);
				this._mainForm.ChangeMenuItemState("deselectAll", false);
				this._mainForm.ChangeMenuItemState("removeAll", false);
				this._mainForm.ChangeMenuItemState("removeSelected", false);
				this._mainForm.ChangeMenuItemState("selectAll2", false);
				this._mainForm.ChangeMenuItemState("deselectAll2", false);
				this._mainForm.ChangeMenuItemState("removeAll2", false);
				this._mainForm.ChangeMenuItemState("removeSelected2", false);
				this._mainForm.ChangeMenuItemState("sendConfig", false);
				this._mainForm.ChangeMenuItemState("sendConfigBtn", false);
				this._mainForm.ChangeMenuItemState("diagnosis", false);
				this._mainForm.ChangeMenuItemState("diagnosisBtn", false);
				this._mainForm.ChangeMenuItemState("test", false);
				if (((WPFMainForm)this._mainForm).GetConnectionManager() != null)
				{
					this._mainForm.ChangeMenuItemState("scanAutomation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanAutomationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanThermoregulation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanThermoregulationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("newScan", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
				}

				return;
			}

			this._mainForm.ChangeMenuItemState("selectAll", true);
			this._mainForm.ChangeMenuItemState("removeAll", true);
			this._mainForm.ChangeMenuItemState("selectAll2", true);
			this._mainForm.ChangeMenuItemState("removeAll2", true);
		}

		/// <summary>
		/// Function to manage plant menu items states.
		/// </summary>
		/// <param name="deviceSelectionMode">A DeviceSelectionModes with devices selection mode</param>
		/// <param name="selectedBtDevices">A List of BT Devices with all devices selected</param>
		internal void ChangePlantMenuItemStates(DeviceSelectionModes deviceSelectionMode, List<BTDevice> selectedBTDevices)
		{
			this.ChangePlantMenuItemStates(deviceSelectionMode, selectedBTDevices, new List<Device>());
		}

		/// <summary>
		/// Function to manage plant menu items states.
		/// </summary>
		/// <param name="deviceSelectionMode">A DeviceSelectionModes with devices selection mode</param>
		/// <param name="selectedBtDevices">A List of BT Devices with all devices selected</param>
		/// <param name="selectedDevices">A List of all selected devices</param>
		internal void ChangePlantMenuItemStates(DeviceSelectionModes deviceSelectionMode, List<BTDevice> selectedBTDevices, List<Device> selectedDevices)
		{

			// Check whether there are external configuration software involved
			bool isConfSwDevice = false;
			if (selectedDevices != null)
			{
				foreach (Device item in selectedDevices)
				{
					if (item.IsManagedByExternalSw)
					{
						isConfSwDevice = true;
					}
				}
			}

			// Change menu item states
			switch (deviceSelectionMode)
			{
				case DeviceSelectionModes.None:
					this._mainForm.ChangeMenuItemState("selectAll", false);
					this._mainForm.ChangeMenuItemState("deselectAll", false);
					this._mainForm.ChangeMenuItemState("remove", false);
					this._mainForm.ChangeMenuItemState("removeAll", false);
					this._mainForm.ChangeMenuItemState("removeSelected", false);
					this._mainForm.ChangeMenuItemState("selectAll2", false);
					this._mainForm.ChangeMenuItemState("deselectAll2", false);
					this._mainForm.ChangeMenuItemState("removeAll2", false);
					this._mainForm.ChangeMenuItemState("removeSelected2", false);
					this._mainForm.ChangeMenuItemState("configure", false);
					this._mainForm.ChangeMenuItemState("deviceExport", false);
					this._mainForm.ChangeMenuItemState("download", false);
					this._mainForm.ChangeMenuItemState("upload", false);
					this._mainForm.ChangeMenuItemState("updateFrw", false);
					this._mainForm.ChangeMenuItemState("sendConfig", false);
					this._mainForm.ChangeMenuItemState("sendConfigBtn", false);
					this._mainForm.ChangeMenuItemState("diagnosis", false);
					this._mainForm.ChangeMenuItemState("diagnosisBtn", false);
					this._mainForm.ChangeMenuItemState("requestInfo", false);
					this._mainForm.ChangeMenuItemState("deviceImport", true);
					this._mainForm.ChangeMenuItemState("copy", false);
					this._mainForm.ChangeMenuItemState("test", false);

					if (((WPFMainForm)this._mainForm).GetConnectionManager() != null)
					{
						if (!((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected)
						{
							this._mainForm.ChangeMenuItemState("scanAutomation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("scanAutomationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("scanThermoregulation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("scanThermoregulationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("newScan", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
						}
					}
					break;

				case DeviceSelectionModes.FirstDevSel:

					this._mainForm.ChangeMenuItemState("selectAll", true);
					this._mainForm.ChangeMenuItemState("deselectAll", false);
					this._mainForm.ChangeMenuItemState("remove", false);
					this._mainForm.ChangeMenuItemState("removeSelected", false);
					this._mainForm.ChangeMenuItemState("selectAll2", true);
					this._mainForm.ChangeMenuItemState("deselectAll2", false);
					this._mainForm.ChangeMenuItemState("removeSelected2", false);
					this._mainForm.ChangeMenuItemState("sendConfig", false);
					this._mainForm.ChangeMenuItemState("sendConfigBtn", false);
					this._mainForm.ChangeMenuItemState("diagnosis", false);
					this._mainForm.ChangeMenuItemState("diagnosisBtn", false);
					this._mainForm.ChangeMenuItemState("configure", false);
					this._mainForm.ChangeMenuItemState("deviceExport", false);
					this._mainForm.ChangeMenuItemState("download", false);
					this._mainForm.ChangeMenuItemState("upload", false);
					this._mainForm.ChangeMenuItemState("updateFrw", false);
					this._mainForm.ChangeMenuItemState("requestInfo", false);
					this._mainForm.ChangeMenuItemState("deviceImport", true);
					this._mainForm.ChangeMenuItemState("copy", false);
					this._mainForm.ChangeMenuItemState("test", false);

					if (((WPFMainForm)this._mainForm).GetConnectionManager() != null)
					{
						if (!((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected)
						{
							this._mainForm.ChangeMenuItemState("scanAutomation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("scanAutomationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("scanThermoregulation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("scanThermoregulationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
							this._mainForm.ChangeMenuItemState("newScan", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
						}
					}
					break;

				case DeviceSelectionModes.MonoDevSel:

					this._mainForm.ChangeMenuItemState("selectAll", true);
					this._mainForm.ChangeMenuItemState("deselectAll", true);
					this._mainForm.ChangeMenuItemState("removeAll", true);
					this._mainForm.ChangeMenuItemState("removeSelected", true);
					this._mainForm.ChangeMenuItemState("selectAll2", true);
					this._mainForm.ChangeMenuItemState("deselectAll2", true);
					this._mainForm.ChangeMenuItemState("removeAll2", true);
					this._mainForm.ChangeMenuItemState("removeSelected2", true);
					this._mainForm.ChangeMenuItemState("remove", true);
					this._mainForm.ChangeMenuItemState("sendConfig", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway && d.ConfigMode != ConfigModeEnum.None; }));
					this._mainForm.ChangeMenuItemState("sendConfigBtn", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway && d.ConfigMode != ConfigModeEnum.None; }));
					this._mainForm.ChangeMenuItemState("diagnosis", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway; }));
					this._mainForm.ChangeMenuItemState("diagnosisBtn", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway; }));
					this._mainForm.ChangeMenuItemState("configure", true);
					this._mainForm.ChangeMenuItemState("deviceExport", true);
					this._mainForm.ChangeMenuItemState("download", !isConfSwDevice);
					this._mainForm.ChangeMenuItemState("upload", !isConfSwDevice);
					this._mainForm.ChangeMenuItemState("updateFrw", !isConfSwDevice);
					this._mainForm.ChangeMenuItemState("requestInfo", !isConfSwDevice);
					this._mainForm.ChangeMenuItemState("deviceImport", true);
					this._mainForm.ChangeMenuItemState("copy", true);
					this._mainForm.ChangeMenuItemState("test", selectedBTDevices.Exists(delegate(BTDevice d){ return d.Device_Family == "2" || d.Device_Family == "4"; }));
					
					if (((WPFMainForm)this._mainForm).GetConnectionManager() != null)
					{
						this._mainForm.ChangeMenuItemState("scanAutomation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
						this._mainForm.ChangeMenuItemState("scanAutomationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
						this._mainForm.ChangeMenuItemState("scanThermoregulation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
						this._mainForm.ChangeMenuItemState("scanThermoregulationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
						this._mainForm.ChangeMenuItemState("newScan", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);

						if (!((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected)
						{
							this._mainForm.ChangeMenuItemState("diagnosis", false);
							this._mainForm.ChangeMenuItemState("diagnosisBtn", false);
							this._mainForm.ChangeMenuItemState("sendConfig", false);
							this._mainForm.ChangeMenuItemState("sendConfigBtn", false);
							this._mainForm.ChangeMenuItemState("test", false);
						}
					}

					// Check the external configuration software installation
					if ((this.CheckSwInstallationRequired != null) && 
                        (selectedDevices != null) && 
                        (selectedDevices.Count > 0) &&
                        (selectedDevices[0].IsManagedByExternalSw))
					{
                        bool isConfSwInstalled = this.CheckSwInstallationRequired(selectedDevices[0].ExternalConfigurationSw);
						this._mainForm.ChangeMenuItemState("launchConfigSw", isConfSwInstalled);
					}

					break;

				case DeviceSelectionModes.PartialDevSel:
				
				this._mainForm.ChangeMenuItemState("selectAll", true);
				this._mainForm.ChangeMenuItemState("deselectAll", true);
				this._mainForm.ChangeMenuItemState("removeAll", true);
				this._mainForm.ChangeMenuItemState("removeSelected", true);
				this._mainForm.ChangeMenuItemState("selectAll2", true);
				this._mainForm.ChangeMenuItemState("deselectAll2", true);
				this._mainForm.ChangeMenuItemState("removeAll2", true);
				this._mainForm.ChangeMenuItemState("removeSelected2", true);
				this._mainForm.ChangeMenuItemState("remove", true);
				this._mainForm.ChangeMenuItemState("sendConfig", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway && d.ConfigMode != ConfigModeEnum.None; }));
				this._mainForm.ChangeMenuItemState("sendConfigBtn", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway && d.ConfigMode != ConfigModeEnum.None; }));
				this._mainForm.ChangeMenuItemState("diagnosis", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway; }));
				this._mainForm.ChangeMenuItemState("diagnosisBtn", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway; }));
				this._mainForm.ChangeMenuItemState("configure", false);
				this._mainForm.ChangeMenuItemState("deviceExport", false);
				this._mainForm.ChangeMenuItemState("download", false);
				this._mainForm.ChangeMenuItemState("upload", false);
				this._mainForm.ChangeMenuItemState("updateFrw", false);
				this._mainForm.ChangeMenuItemState("requestInfo", false);
				this._mainForm.ChangeMenuItemState("deviceImport", true);
				this._mainForm.ChangeMenuItemState("copy", true);
				this._mainForm.ChangeMenuItemState("test", selectedBTDevices.Exists(delegate(BTDevice d){ return d.Device_Family == "2" || d.Device_Family == "4"; }));
					
				if (((WPFMainForm)this._mainForm).GetConnectionManager() != null)
				{
					this._mainForm.ChangeMenuItemState("scanAutomation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanAutomationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanThermoregulation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanThermoregulationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("newScan", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);

					if (!((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected)
					{
						this._mainForm.ChangeMenuItemState("diagnosis", false);
						this._mainForm.ChangeMenuItemState("diagnosisBtn", false);
						this._mainForm.ChangeMenuItemState("sendConfig", false);
						this._mainForm.ChangeMenuItemState("sendConfigBtn", false);
						this._mainForm.ChangeMenuItemState("test", false);
					}
				}
				break;   
				case DeviceSelectionModes.Any:

				this._mainForm.ChangeMenuItemState("selectAll", true);
				this._mainForm.ChangeMenuItemState("deselectAll", true);
				this._mainForm.ChangeMenuItemState("removeAll", true);
				this._mainForm.ChangeMenuItemState("removeSelected", true);
				this._mainForm.ChangeMenuItemState("selectAll2", true);
				this._mainForm.ChangeMenuItemState("deselectAll2", true);
				this._mainForm.ChangeMenuItemState("removeAll2", true);
				this._mainForm.ChangeMenuItemState("removeSelected2", true);
				this._mainForm.ChangeMenuItemState("remove", true);
				this._mainForm.ChangeMenuItemState("sendConfig", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway && d.ConfigMode != ConfigModeEnum.None; }));
				this._mainForm.ChangeMenuItemState("sendConfigBtn", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway && d.ConfigMode != ConfigModeEnum.None; }));
				this._mainForm.ChangeMenuItemState("diagnosis", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway; }));
				this._mainForm.ChangeMenuItemState("diagnosisBtn", selectedBTDevices.Exists(delegate(BTDevice d){ return !d.Is_Gateway; }));
				this._mainForm.ChangeMenuItemState("configure", true);
				this._mainForm.ChangeMenuItemState("deviceExport", true);
				this._mainForm.ChangeMenuItemState("download", true);
				this._mainForm.ChangeMenuItemState("upload", true);
				this._mainForm.ChangeMenuItemState("updateFrw", true);
				this._mainForm.ChangeMenuItemState("requestInfo", true);
				this._mainForm.ChangeMenuItemState("deviceImport", true);
				this._mainForm.ChangeMenuItemState("copy", true);
				this._mainForm.ChangeMenuItemState("test", selectedBTDevices.Exists(delegate(BTDevice d){ return d.Device_Family == "2" || d.Device_Family == "4"; }));

                if ((((WPFMainForm)this._mainForm).GetConnectionManager() != null))
				{
					this._mainForm.ChangeMenuItemState("scanAutomation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanAutomationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanThermoregulation", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("scanThermoregulationBtn", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					this._mainForm.ChangeMenuItemState("newScan", ((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected);
					
					if (!((WPFMainForm)this._mainForm).GetConnectionManager().IsConnected)
					{
						this._mainForm.ChangeMenuItemState("diagnosis", false);
						this._mainForm.ChangeMenuItemState("diagnosisBtn", false);
						this._mainForm.ChangeMenuItemState("sendConfig", false);
						this._mainForm.ChangeMenuItemState("sendConfigBtn", false);
						this._mainForm.ChangeMenuItemState("test", false);
					}
				}

				break;
			default:
				break;
			}

			// Check protocol operations availability
			if (AppAttributes.ProtocolOperationsDisabled)
			{
				this._mainForm.ChangeMenuItemState("download", false);
				this._mainForm.ChangeMenuItemState("upload", false);
				this._mainForm.ChangeMenuItemState("updateFrw", false);
				this._mainForm.ChangeMenuItemState("requestInfo", false);
			}

			// Devices managed by an external configuration software
			this._mainForm.ChangeMenuItemVisibility("launchConfigSw",
				(
					isConfSwDevice &&
					(deviceSelectionMode == DeviceSelectionModes.MonoDevSel)
				));
			this._mainForm.ChangeMenuItemVisibility("downloadConfigSw",
				(
					isConfSwDevice && 
					(deviceSelectionMode == DeviceSelectionModes.MonoDevSel)
				));

			// Normal devices
			bool isConfigDeviceActive = !isConfSwDevice || !(deviceSelectionMode == DeviceSelectionModes.MonoDevSel);
			this._mainForm.ChangeMenuItemVisibility("configure", isConfigDeviceActive);
			this._mainForm.ChangeMenuGroupVisibility("grpImpExp", isConfigDeviceActive);
			this._mainForm.ChangeMenuGroupVisibility("grpReqInfo", isConfigDeviceActive);
			this._mainForm.ChangeMenuGroupVisibility("grpDwnUpl", isConfigDeviceActive);
			this._mainForm.ChangeMenuGroupVisibility("grpFwUpd", isConfigDeviceActive);
		}

	
		/// <summary>
		/// The get template from device selector.
		/// </summary>
		/// <param name="isMultiple">
		/// The is multiple.
		/// </param>
		/// <returns>
		/// The System.Windows.DataTemplate.
		/// </returns>
		internal DataTemplate GetTemplateFromDeviceSelector(bool isMultiple)
		{
			if (this._componentManager.IsComponentInList("deviceSelector"))
			{
				object template;
				this._componentManager.CallGMCMethod(
					"deviceSelector",
					"getTemplate",
					new Dictionary<string, object>() { { "isMultiple", isMultiple } },
					out template);

				return (DataTemplate)template;
			}

			return null;
		}
		
		/// <summary>
		/// Method aimed at load the selected device on the PlantManager.
		/// </summary>
		internal void AddDevicesToPlantManager(IList devices)
		{
			if (this._componentManager.IsComponentInList(this.GetCurrentPlantManagerKey()))
			{
				this._componentManager.CallGMCMethod(
					this.GetCurrentPlantManagerKey(),
					"AddDevices",
					new Dictionary<string, object>() { { "devices", devices } });
			}
		}

		/// <summary>
		/// Method aimed at clear devices on the PlantManager.
		/// </summary>
		internal void ClearDevicesOnPlantManager()
		{
			if (this._componentManager.IsComponentInList(this.GetCurrentPlantManagerKey()))
			{
				this._componentManager.CallGMCMethod(
					this.GetCurrentPlantManagerKey(),
					"ClearDevices",
					new Dictionary<string, object>());
			}
		}

		/// <summary>
		/// The add most used devices to device selector.
		/// </summary>
		/// <param name="devices">
		/// The devices.
		/// </param>
		internal void AddMostUsedDevicesToDeviceSelector(IList devices)
		{
			if (this._componentManager.IsComponentInList("deviceSelector"))
			{
				this._componentManager.CallGMCMethod(
					"deviceSelector",
					"addMostUsedDevices",
					new Dictionary<string, object>() { { "devices", devices } });
			}
		}

		/// <summary>
		/// The check devices.
		/// </summary>
		/// <param name="devicesCodes">
		/// The devices codes.
		/// </param>
		/// <returns>
		/// The System.Boolean.
		/// </returns>
		internal bool CheckDevices(List<string> devicesCodes)
		{
			return this.CheckDevicesRequested == null || this.CheckDevicesRequested(devicesCodes);
		}

		/// <summary>
		/// The add devices.
		/// </summary>
		/// <param name="devices">
		/// The devices.
		/// </param>
		internal void AddDevices(IList devices)
		{
			if (this.AddDevicesRequested != null)
			{
				this.AddDevicesRequested(this, devices);
			}
		}

		/// <summary>
		/// The show back office request.
		/// </summary>
		internal void ShowBackOfficeRequest()
		{
			if (this.ShowBackOfficeRequested != null)
			{
				this.ShowBackOfficeRequested(this, null);
			}
		}

		/// <summary>
		/// The hide back office request.
		/// </summary>
		internal void HideBackOfficeRequest()
		{
			if (this.HideBackOfficeRequested != null)
			{
				this.HideBackOfficeRequested(this, null);
			}
		}

		/// <summary>
		/// Function to get the current PlantManager component key.
		/// </summary>
		/// <returns>A string with PlantManager GMC key</returns>
		private string GetCurrentPlantManagerKey()
		{
			string result = string.Empty;

			if (this._componentManager.IsComponentInList("plantManager"))
			{
				result = "plantManager";
			}
			else if (this._componentManager.IsComponentInList("plantManager3"))
			{
				result = "plantManager3";
			}

			return result;
		}

		#endregion
	}
}
}
