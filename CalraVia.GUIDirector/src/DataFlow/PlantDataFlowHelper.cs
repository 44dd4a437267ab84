/*
 * Keeps one shared registry of per-device data-flow helpers, keyed by device Guid, next to a
 * PlantFileManager that holds the plant's device list and its plant.xml. A device is added by
 * creating its helper, opening its project, copying the PE/PI values onto the device and then
 * recording it in the plant manager. A current Guid picks the helper that receives the
 * current-project calls, and those calls do nothing while it is Guid.Empty. Events from the plant
 * manager and from every helper are raised again by this class, but project file name and status
 * changes pass only for the current Guid. A working folder under the app data folder is wiped and
 * recreated at construction, on a new plant and on an opened plant, and it is deleted on Dispose.
 */
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIMaster.Common;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using CalraVia.SVM;
using CalraVia.SVM.Model;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Controls;
using System.Xml;
using Device = CalraVia.PlantDatabaseManager.Device;

namespace CalraVia.GUIDirector.DataFlow
{
    /// <summary>
    /// Singleton: the constructor is private, so instances come only from GetInstance, and every
    /// caller shares the dictionary, the current Guid and the working folder.
    /// </summary>
    internal class PlantDataFlowHelper : IPlantDataFlowHelper
    {
        #region Events

        /// <summary>
        /// Raised by the plant-manager handlers below with the plant manager's own sender and
        /// arguments.
        /// </summary>
        public event EventHandler PlantSaving;
        public event EventHandler PlantSaved;
        public event PlantFileStatusChangedEventHandler PlantFileStatusChanged;
        public event PlantFileNameChangedEventHandler PlantFileNameChanged;
        public event DeviceServicePackMissingEventHandler DeviceServicePackMissing;
        /// <summary>
        /// Raised only when the Guid reported by the helper equals the current Guid, whereas
        /// ProjectXmlModified and ProjectNameModified pass for any registered helper.
        /// </summary>
        public event ProjectFileStatusChangedEventHandler ProjectFileStatusChanged;
        public event ProjectFileNameChangedEventHandler ProjectFileNameChanged;
        public event ProjectXmlModifiedHandler ProjectXmlModified;
        public event PropertyModifiedHandler ProjectNameModified;

        #endregion

        #region Instance management

        /// <summary>
        /// The lock guards only the lazy creation in GetInstance; ReleaseInstance does not take it.
        /// </summary>
        private static readonly object _lockObj = new object();
        private static PlantDataFlowHelper _instance;

        /// <summary>
        /// On the first call, this creates the instance under the lock. Later calls return the same
        /// object until ReleaseInstance clears it.
        /// </summary>
        internal static PlantDataFlowHelper GetInstance()
        {
            lock (_lockObj)
            {
                return _instance ?? (_instance = new PlantDataFlowHelper());
            }
        }

        /// <summary>
        /// This drops only the static reference. The next GetInstance builds a new instance, whose
        /// constructor wipes and recreates the plantData folder.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        #endregion

        #region Fields and Properties

        /// <summary>
        /// Subfolder of AppFolderManager.AppDataFolder that holds plant.xml and one subfolder per
        /// device Guid.
        /// </summary>
        private const string _multiProjectDataFlowSubFolder = "plantData";
        /// <summary>
        /// Guid.Empty means no project is opened, and the current-project methods below test
        /// exactly this value.
        /// </summary>
        private Guid _currentGuid;
        /// <summary>
        /// Root given to every DeviceDataFlowHelper. CloneDataFlowHelper copies the subfolder named
        /// after the old Guid to one named after the new Guid.
        /// </summary>
        private readonly string _multiProjectDataFlowFolder;
        private PlantFileManager _plantFileManager;
        /// <summary>
        /// Built fresh on each read from the working folder, so it always points inside the folder
        /// that CreatePlantDataFolder recreates.
        /// </summary>
        internal string PlantXmlFullPath
        {
            get
            {
                return Path.Combine(_multiProjectDataFlowFolder, "plant.xml");
            }
        }
        /// <summary>
        /// Holds one helper per device Guid. Dictionary.Add throws ArgumentException for a Guid
        /// already present, so a device can be registered only once.
        /// </summary>
        private readonly Dictionary<Guid, DeviceDataFlowHelper> _dictGuidDataFlow =
            new Dictionary<Guid, DeviceDataFlowHelper>();

        /// <summary>
        /// Kept in step with _currentGuid by SetCurrentDataFlowHelper. It is null when no project
        /// is opened or when the current Guid has no registered helper.
        /// </summary>
        public DeviceDataFlowHelper CurrentDeviceDataFlowHelper { get; private set; }

        public DeviceAttributes CurrentDeviceAttribute
        {
            get
            {
                return CurrentDeviceDataFlowHelper != null ?
                    CurrentDeviceDataFlowHelper.GetDeviceAttributes() : null;
            }
        }

        internal bool ManageLocalization { get; set; }
        #endregion

        #region c-tor

        /// <summary>
        /// Order matters: the folder path is set first, because both CreatePlantDataFolder and
        /// PlantXmlFullPath read it before the PlantFileManager is built.
        /// </summary>
        private PlantDataFlowHelper()
        {
            _multiProjectDataFlowFolder = Path.Combine(AppFolderManager.AppDataFolder, _multiProjectDataFlowSubFolder);
            // Removes anything left in the folder from an earlier run before this session starts
            // using it.
            CreatePlantDataFolder();

            ResetCurrentGuid();
            _plantFileManager = new PlantFileManager(PlantXmlFullPath);
            AssignPlantFileManagerEvents();
        }
        #endregion

        #region Events assignment

        /// <summary>
        /// The null check covers the state after DisposeFileManager, which sets the field to null.
        /// </summary>
        private void AssignPlantFileManagerEvents()
        {
            if (_plantFileManager == null)
                return;

            _plantFileManager.PlantFileNameChanged += _plantFileManager_PlantFileNameChanged;
            _plantFileManager.PlantFileStatusChanged += _plantFileManager_PlantFileStatusChanged;
            _plantFileManager.PlantSaved += _plantFileManager_PlantSaved;
            _plantFileManager.PlantSaving += _plantFileManager_PlantSaving;
            _plantFileManager.DeviceServicePackMissing += _plantFileManager_DeviceServicePackMissing;
        }

        private void UnassignPlantFileManagerEvents()
        {
            if (_plantFileManager == null)
                return;

            _plantFileManager.PlantFileNameChanged -= _plantFileManager_PlantFileNameChanged;
            _plantFileManager.PlantFileStatusChanged -= _plantFileManager_PlantFileStatusChanged;
            _plantFileManager.PlantSaved -= _plantFileManager_PlantSaved;
            _plantFileManager.PlantSaving -= _plantFileManager_PlantSaving;
            _plantFileManager.DeviceServicePackMissing -= _plantFileManager_DeviceServicePackMissing;
        }

        /// <summary>
        /// Passes the plant manager's sender through unchanged, so subscribers see the plant
        /// manager as sender.
        /// </summary>
        private void _plantFileManager_PlantSaving(object sender, EventArgs e)
        {
            if (PlantSaving != null)
                PlantSaving(sender, e);
        }
        private void _plantFileManager_PlantSaved(object sender, EventArgs e)
        {
            if (PlantSaved != null)
                PlantSaved(sender, e);
        }
        private void _plantFileManager_PlantFileStatusChanged(ProjectStatus projectStatus)
        {
            if (PlantFileStatusChanged != null)
                PlantFileStatusChanged(projectStatus);
        }

        private void _plantFileManager_PlantFileNameChanged(string fileName)
        {
            if (PlantFileNameChanged != null)
                PlantFileNameChanged(fileName);
        }
        private void _plantFileManager_DeviceServicePackMissing(string deviceType)
        {
            if (DeviceServicePackMissing != null)
                DeviceServicePackMissing(deviceType);
        }
        #endregion

        #region Get/Create/Remove DataFlowHelper

        private bool ExistsDevice(Guid guid)
        {
            return _dictGuidDataFlow.ContainsKey(guid);
        }

        /// <summary>
        /// Returns null for an unknown Guid instead of letting the dictionary indexer throw
        /// KeyNotFoundException.
        /// </summary>
        public DeviceDataFlowHelper GetDeviceDataFlowHelper(Guid guid)
        {
            if (!ExistsDevice(guid))
                return null;

            return _dictGuidDataFlow[guid];
        }

        /// <summary>
        /// Overload for the current Guid; it returns null while no project is opened, because
        /// Guid.Empty is never looked up with a helper here.
        /// </summary>
        private DeviceDataFlowHelper GetDeviceDataFlowHelper()
        {
            return GetDeviceDataFlowHelper(_currentGuid);
        }

        /// <summary>
        /// The whole working folder is deleted and then recreated empty, so every device subfolder
        /// and any plant.xml inside it are lost.
        /// </summary>
        private void CreatePlantDataFolder()
        {
            BTUtil.SafeDeleteDirectory(_multiProjectDataFlowFolder);
            BTUtil.CreateFolder(_multiProjectDataFlowFolder);
        }

        /// <summary>
        /// Events are unhooked before Dispose so the released manager no longer calls back into
        /// this class. Setting the field to null makes a second call a no-op.
        /// </summary>
        private void DisposeFileManager()
        {
            if (_plantFileManager == null)
                return;

            UnassignPlantFileManagerEvents();
            _plantFileManager.Dispose();
            _plantFileManager = null;
        }

        #endregion

        #region Guids management

        /// <summary>
        /// Returns a new list, so callers can change it or keep it while devices are added or
        /// removed.
        /// </summary>
        public List<Guid> GetGuids()
        {
            List<Guid> keys = new List<Guid>();
            if (_dictGuidDataFlow == null || _dictGuidDataFlow.Count == 0)
                return keys;

            keys.AddRange(_dictGuidDataFlow.Keys);
            return keys;
        }

        /// <summary>
        /// Returns a snapshot of the helpers; GetProjectNameWithErrors iterates over this copy
        /// rather than over the dictionary.
        /// </summary>
        internal List<DeviceDataFlowHelper> GetDataFlowHelpers()
        {
            List<DeviceDataFlowHelper> dataFlowHelpers = new List<DeviceDataFlowHelper>();

            if (_dictGuidDataFlow == null || _dictGuidDataFlow.Count == 0)
                return dataFlowHelpers;

            dataFlowHelpers.AddRange(_dictGuidDataFlow.Values);
            return dataFlowHelpers;
        }
        #endregion

        #region AddDevice

        /// <summary>
        /// With CopyAndPaste, no helper is created and no project is opened, and only the plant
        /// entry is added. In every other mode, the helper must open a project first, and a false
        /// result from that open is returned before the plant manager is touched.
        /// </summary>
        public bool AddDevice(Device device, string fileName, AddDeviceMode addDeviceMode)
        {
            //Se addDeviceMode è CopyAndPaste, non serve ricaricare il dispositivo.
            if (addDeviceMode != AddDeviceMode.CopyAndPaste)
            {
                Guid guid = device.Guid;
                // The project name is passed to the open call only when the device was dragged
                // from a project; otherwise it is null.
                string projectName = device.DragAndDropSender == DragAndDropSender.Project ? device.ProjectName : null;
                // Throws BTException when no attributes match device.IdItem, and ArgumentException
                // when a helper for this Guid is already registered.
                DeviceDataFlowHelper ddfh = CreateDeviceDataFlowHelper(guid, device.IdItem);

                // A null or empty fileName opens the device's default project; any other value
                // opens that file.
                if (string.IsNullOrEmpty(fileName))
                {
                    if (!ddfh.TryOpenDefaultPrj(projectName))
                        return false;
                }
                else
                {
                    if (!ddfh.TryOpenPrjFile(fileName, projectName))
                        return false;
                }

                // The eight PE/PI strings are copied onto the device before it is wrapped in a
                // PlantDevice, so the plant entry carries the values read from the opened project.
                string tempStr;

                ddfh.GetPEEnabled(out tempStr);
                device.PEEnabled = tempStr;
                ddfh.GetPEBaseAddress(out tempStr);
                device.PEBaseAddress = tempStr;
                ddfh.GetPELowAddress(out tempStr);
                device.PELowAddress = tempStr;
                ddfh.GetPEHighAddress(out tempStr);
                device.PEHighAddress = tempStr;

                ddfh.GetPIEnabled(out tempStr);
                device.PIEnabled = tempStr;
                ddfh.GetPIBaseAddress(out tempStr);
                device.PIBaseAddress = tempStr;
                ddfh.GetPILowAddress(out tempStr);
                device.PILowAddress = tempStr;
                ddfh.GetPIHighAddress(out tempStr);
                device.PIHighAddress = tempStr;
            }

            _plantFileManager.AddDevice(new PlantDevice(device));
            return true;
        }

        /// <summary>
        /// An unknown Guid is ignored. Helpers marked temporary are left out of GetValidationItems.
        /// </summary>
        public void SetDeviceDataFlowHelperTemporary(Guid guid, bool isTemporary)
        {
            if (_dictGuidDataFlow == null || !_dictGuidDataFlow.ContainsKey(guid))
                return;

            _dictGuidDataFlow[guid].IsTemporary = isTemporary;
        }

        #endregion

        #region UpdateDevice/Project info

        /// <summary>
        /// An unknown Guid is ignored without error.
        /// </summary>
        public void SetProjectName(Guid guid, string projectName)
        {
            if (ExistsDevice(guid))
                GetDeviceDataFlowHelper(guid).SetProjectName(projectName);
        }

        /// <summary>
        /// Writes the project's PE/PI values into the caller's Device object and then passes a new
        /// PlantDevice built from it to the plant manager. A null device or an unregistered Guid
        /// leaves everything unchanged.
        /// </summary>
        public void UpdateDeviceWithDataFromProject(Device device)
        {
            if (device == null)
                return;

            DeviceDataFlowHelper dataFlowHelper = GetDeviceDataFlowHelper(device.Guid);
            if (dataFlowHelper == null)
                return;

            string str;
            dataFlowHelper.GetPEEnabled(out str);
            device.PEEnabled = str;
            dataFlowHelper.GetPEBaseAddress(out str);
            device.PEBaseAddress = str;
            dataFlowHelper.GetPELowAddress(out str);
            device.PELowAddress = str;
            dataFlowHelper.GetPEHighAddress(out str);
            device.PEHighAddress = str;

            dataFlowHelper.GetPIEnabled(out str);
            device.PIEnabled = str;
            dataFlowHelper.GetPIBaseAddress(out str);
            device.PIBaseAddress = str;
            dataFlowHelper.GetPILowAddress(out str);
            device.PILowAddress = str;
            dataFlowHelper.GetPIHighAddress(out str);
            device.PIHighAddress = str;

            _plantFileManager.UpdateDevice(new PlantDevice(device));
        }

        /// <summary>
        /// Unlike the overload that takes a Device, this one edits the PlantDevice already held by
        /// the plant manager and also copies the project name. It reads all values first and does
        /// nothing if the plant has no entry for the Guid.
        /// </summary>
        internal void UpdateDeviceWithDataFromProject(Guid guid)
        {
            DeviceDataFlowHelper dataFlowHelper = GetDeviceDataFlowHelper(guid);
            if (dataFlowHelper == null)
                return;

            string peEnabled;
            dataFlowHelper.GetPEEnabled(out peEnabled);
            string peBaseAddress;
            dataFlowHelper.GetPEBaseAddress(out peBaseAddress);
            string peLowAddress;
            dataFlowHelper.GetPELowAddress(out peLowAddress);
            string peHighAddress;
            dataFlowHelper.GetPEHighAddress(out peHighAddress);

            string piEnabled;
            dataFlowHelper.GetPIEnabled(out piEnabled);
            string piBaseAddress;
            dataFlowHelper.GetPIBaseAddress(out piBaseAddress);
            string piLowAddress;
            dataFlowHelper.GetPILowAddress(out piLowAddress);
            string piHighAddress;
            dataFlowHelper.GetPIHighAddress(out piHighAddress);
            string projectName;
            dataFlowHelper.GetProjectName(out projectName);

            // List.Find returns null when no plant entry has this Guid, which ends the update.
            PlantDevice pd = _plantFileManager.GetDevices().Find(p => p.Guid == guid);
            if (pd == null)
                return;
            pd.PEEnabled = peEnabled;
            pd.PIEnabled = piEnabled;
            pd.PEBaseAddress = peBaseAddress;
            pd.PIBaseAddress = piBaseAddress;
            pd.PILowAddress = piLowAddress;
            pd.PELowAddress = peLowAddress;
            pd.PIHighAddress = piHighAddress;
            pd.PEHighAddress = peHighAddress;
            pd.ProjectName = projectName;

            _plantFileManager.UpdateDevice(pd);
        }
        #endregion

        #region
        /// <summary>
        /// Looks the attributes up by string device id, whereas the internal overload below looks
        /// them up by numeric item id; both end in the same private overload.
        /// </summary>
        public DeviceDataFlowHelper CreateDeviceDataFlowHelper(Guid guid, string deviceId)
        {
            DeviceAttributes deviceAttributes = AppAttributes.GetDeviceAttribute(deviceId);
            return CreateDeviceDataFlowHelper(guid, deviceAttributes);
        }

        internal DeviceDataFlowHelper CreateDeviceDataFlowHelper(Guid guid, int idItem)
        {
            DeviceAttributes deviceAttributes = AppAttributes.GetDeviceAttributesByIdItem(idItem);
            return CreateDeviceDataFlowHelper(guid, deviceAttributes);
        }

        /// <summary>
        /// Shared end of both overloads: it rejects missing attributes, builds the helper on the
        /// working folder and registers it, which also subscribes to its events.
        /// </summary>
        private DeviceDataFlowHelper CreateDeviceDataFlowHelper(Guid guid, 
            DeviceAttributes deviceAttributes)
        {
            if (deviceAttributes == null)
                throw new BTException("DeviceAttributes not found!");

            
            DeviceDataFlowHelper ddfh = new DeviceDataFlowHelper(_multiProjectDataFlowFolder,
                guid, deviceAttributes);

            AddDataFlowHelper(guid, ddfh);
            return ddfh;
        }

        /// <summary>
        /// Returns null when oldGuid has no helper. For example, cloning A to B copies plantData/A
        /// to plantData/B after deleting any existing plantData/B, so stale files are not mixed in.
        /// When plantData/A does not exist, only the helper is cloned.
        /// </summary>
        public DeviceDataFlowHelper CloneDataFlowHelper(Guid oldGuid, Guid newGuid)
        {
            DeviceDataFlowHelper ddfh = GetDeviceDataFlowHelper(oldGuid);
            if (ddfh == null)
                return null;

            DeviceDataFlowHelper newDdfh = ddfh.Clone(newGuid);
            string oldDirectory = Path.Combine(_multiProjectDataFlowFolder, oldGuid.ToString());
            string newDirectory = Path.Combine(_multiProjectDataFlowFolder, newGuid.ToString());

            //Copio solo se esiste la vecchia directory.
            if (Directory.Exists(oldDirectory))
            {
                BTUtil.SafeDeleteDirectory(newDirectory);
                BTUtil.CopyFolder(oldDirectory, newDirectory);
            }

            // Throws ArgumentException if newGuid is already registered; in that case the folder
            // has already been copied.
            AddDataFlowHelper(newGuid, newDdfh);
            return newDdfh;
        }

        /// <summary>
        /// Registration and event subscription are kept together, so every helper in the dictionary
        /// forwards its events. DisposeDevice undoes both.
        /// </summary>
        private void AddDataFlowHelper(Guid guid, DeviceDataFlowHelper dataFlowHelper)
        {
            _dictGuidDataFlow.Add(guid, dataFlowHelper);
            AssignDeviceDataFlowHelperEvents(dataFlowHelper);
        }

        /// <summary>
        /// With openDefaultProject, fileName stays null and the default project is opened.
        /// Otherwise the user picks a file, and fileName holds the dialog result even when the open
        /// then fails.
        /// </summary>
        public bool OpenProject(DeviceDataFlowHelper dataFlowHelper, bool openDefaultProject, 
            out string fileName)
        {
            fileName = null;
            if (openDefaultProject)
                return dataFlowHelper.TryOpenDefaultPrj(null);

            bool dialogResponseIsCancel;
            fileName = DialogsManager.OpenPrj(out dialogResponseIsCancel);

            // Short-circuit: a cancelled dialog returns false without trying to open the file.
            return !dialogResponseIsCancel && dataFlowHelper.TryOpenPrjFile(fileName);
        }
        #endregion

        #region DataFlowEvents

        private void AssignDeviceDataFlowHelperEvents(DeviceDataFlowHelper dataFlowHelper)
        {
            if (dataFlowHelper == null)
                return;

            dataFlowHelper.ProjectFileNameChanged += dataFlowHelper_ProjectFileNameChanged;
            dataFlowHelper.ProjectFileStatusChanged += dataFlowHelper_ProjectFileStatusChanged;
            dataFlowHelper.ProjectXmlModified += dataFlowHelper_ProjectXmlModified;
            dataFlowHelper.ProjectNameModified += dataFlowHelper_ProjectNameModified;
        }

        /// <summary>
        /// Must run before the helper is disposed or dropped, so that a helper no longer registered
        /// cannot raise events through this class.
        /// </summary>
        private void UnassignDeviceDataFlowHelperEvents(DeviceDataFlowHelper dataFlowHelper)
        {
            if (dataFlowHelper == null)
                return;

            dataFlowHelper.ProjectFileNameChanged -= dataFlowHelper_ProjectFileNameChanged;
            dataFlowHelper.ProjectFileStatusChanged -= dataFlowHelper_ProjectFileStatusChanged;
            dataFlowHelper.ProjectXmlModified -= dataFlowHelper_ProjectXmlModified;
            dataFlowHelper.ProjectNameModified -= dataFlowHelper_ProjectNameModified;
        }

        /// <summary>
        /// Forwarded for any registered device, whether or not it is the current one.
        /// </summary>
        private void dataFlowHelper_ProjectNameModified(Guid guid, string projectName)
        {
            if (ProjectNameModified != null)
                ProjectNameModified(guid, projectName);
        }

        private void dataFlowHelper_ProjectXmlModified(Guid guid, XmlDocument project, List<string> paths)
        {
            if (ProjectXmlModified != null)
                ProjectXmlModified(guid, project, paths);
        }

        /// <summary>
        /// File status changes from devices that are not current are dropped by the check in the
        /// raise method.
        /// </summary>
        private void dataFlowHelper_ProjectFileStatusChanged(ProjectStatus projectStatus, Guid guid)
        {
            RaiseProjectFileStatusChangedWithChecks(projectStatus, guid);
        }

        private void dataFlowHelper_ProjectFileNameChanged(string fileName, Guid guid)
        {
            RaiseProjectFileNameChangedWithChecks(fileName, guid);
        }

        private void RaiseProjectFileNameChangedWithChecks(string fileName, Guid guid)
        {
            if (!IsGuidActive(guid))
                return;

            if (ProjectFileNameChanged != null)
                ProjectFileNameChanged(fileName, guid);
        }

        private void RaiseProjectFileStatusChangedWithChecks(ProjectStatus projectStatus, Guid guid)
        {
            if (!IsGuidActive(guid))
                return;

            if (ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(projectStatus, guid);
        }

        /// <summary>
        /// While no project is opened, _currentGuid is Guid.Empty, so only a helper reporting
        /// Guid.Empty would pass.
        /// </summary>
        private bool IsGuidActive(Guid guid)
        {
            return _currentGuid.Equals(guid);
        }

        #endregion

        #region CurrentGuid

        /// <summary>
        /// True for any non-empty current Guid, even one with no registered helper.
        /// </summary>
        internal bool IsAProjectOpened()
        {
            return !_currentGuid.Equals(Guid.Empty);
        }

        /// <summary>
        /// The methods below that index _dictGuidDataFlow[_currentGuid] need the current Guid to be
        /// registered. A non-empty Guid without a helper makes them throw KeyNotFoundException,
        /// while CurrentDeviceDataFlowHelper is simply null.
        /// </summary>
        public void SetCurrentGuid(Guid guid)
        {
            _currentGuid = guid;
            SetCurrentDataFlowHelper();
        }

        public void ResetCurrentGuid()
        {
            _currentGuid = Guid.Empty;
            SetCurrentDataFlowHelper();
        }

        /// <summary>
        /// Chooses the helper for the current Guid, or null when none is opened or the Guid is not
        /// in the dictionary.
        /// </summary>
        private void SetCurrentDataFlowHelper()
        {
            if (!IsAProjectOpened() || !_dictGuidDataFlow.ContainsKey(_currentGuid))
            {
                CurrentDeviceDataFlowHelper = null;
                return;
            }

            CurrentDeviceDataFlowHelper = _dictGuidDataFlow[_currentGuid];
        }

        public Guid GetCurrentGuid()
        {
            return _currentGuid;
        }

        /// <summary>
        /// Returns null while no project is opened; otherwise it asks the current device's helper.
        /// </summary>
        public TxtResourceManager GetResourceManager()
        {
            return IsAProjectOpened() ? _dictGuidDataFlow[_currentGuid].GetResourceManager() : null;
        }

        public string GetDeviceLang()
        {
            return IsAProjectOpened() ? _dictGuidDataFlow[_currentGuid].GetDeviceLang() : null;
        }

        public void SetLinguisticGroup()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetLinguisticGroup();
        }

        #endregion

        internal string GetTimeZone()
        {
            return IsAProjectOpened() ? _dictGuidDataFlow[_currentGuid].GetTimeZone() : null;
        }

        /// <summary>
        /// This and the other void current-project methods below do nothing while no project is
        /// opened, and otherwise forward to the current helper.
        /// </summary>
        public void SetModifiedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetModifiedProjectStatus();
        }

        internal void ResetModifiedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].ResetModifiedProjectStatus();
        }

        /// <summary>
        /// Reports false, not modified, when no project is opened.
        /// </summary>
        public bool IsCurrentProjectModified()
        {
            return !IsAProjectOpened() ? false : _dictGuidDataFlow[_currentGuid].IsModified();
        }

        /// <summary>
        /// Reports false, not saved, when no project is opened, so callers cannot tell "no project"
        /// apart from "unsaved" here.
        /// </summary>
        public bool IsCurrentProjectSaved()
        {
            return !IsAProjectOpened() ? false : _dictGuidDataFlow[_currentGuid].IsSaved();
        }

        public void SaveExtraToExchangeFolder(string xtrPath, string xtrFileName)
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SaveExtraToExchangeFolder(xtrPath, xtrFileName);
        }

        public void RemoveFilesFromExchangeFolder()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].RemoveFilesFromExchangeFolder();
        }
        
        internal void CreateProjectExtraInExchange()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].CreateProjectExtraInExchange();
        }

        //GUI-3249
        public void ResetFileName()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].ResetFileName();
        }

        public void SetNotSavedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetNotSavedProjectStatus();
        }

        public void SetSavedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetSavedProjectStatus();
        }

        public void SetFileName(string filename)
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetFileName(filename);
        }

        public void SetConvertedProject()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetConvertedProject();
        }

        public void SetNotConvertedProject()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetNotConvertedProject();
        }

        /// <summary>
        /// The working folder is deleted before the plant manager is released. Afterwards,
        /// _plantFileManager is null.
        /// </summary>
        public void Dispose()
        {
            BTUtil.SafeDeleteDirectory(_multiProjectDataFlowFolder);
            DisposeFileManager();
        }

        /// <summary>
        /// Returns null, not an empty list, when no project is opened.
        /// </summary>
        internal List<BTFileInfo> GetBTFileInfoListForDownload()
        {
            return IsAProjectOpened() ? _dictGuidDataFlow[_currentGuid].GetBTFileInfoListForDownload() : null;
        }

        /// <summary>
        /// Builds one item per registered helper that is not temporary, in dictionary enumeration
        /// order. An empty dictionary yields an empty list.
        /// </summary>
        public List<ValidationItem> GetValidationItems()
        {
            List<ValidationItem> validationItems = new List<ValidationItem>();
            foreach (DeviceDataFlowHelper dataFlowHelper in _dictGuidDataFlow.Values)
            {
                if (!dataFlowHelper.IsTemporary)
                {
                    validationItems.Add(new ValidationItem()
                    {
                        DeviceType = dataFlowHelper.GetDeviceType(),
                        XmlToValidate = dataFlowHelper.GetProjectXml(),
                        Guid = dataFlowHelper.GetGuid(),
                    });
                }
            }

            return validationItems;
        }

        public XmlDocument GetPlantXml()
        {
            return _plantFileManager.GetPlantXml();
        }

        #region RemoveDevice

        /// <summary>
        /// The plant entry is removed first. The helper is then disposed and dropped, and
        /// DisposeDevice ignores a Guid with no helper.
        /// </summary>
        public void RemoveDevice(Guid guid)
        {
            _plantFileManager.RemoveDevice(guid);
            DisposeDevice(guid, true);
        }

        /// <summary>
        /// removeFromDictionary is false only when called from inside a loop over
        /// _dictGuidDataFlow, because removing during enumeration would make the enumerator throw
        /// InvalidOperationException.
        /// </summary>
        private void DisposeDevice(Guid guid, bool removeFromDictionary)
        {
            if (!ExistsDevice(guid))
                return;

            DeviceDataFlowHelper dataFlowHelper = GetDeviceDataFlowHelper(guid);
            
            UnassignDeviceDataFlowHelperEvents(dataFlowHelper);
            dataFlowHelper.Dispose();
            if (removeFromDictionary)
                _dictGuidDataFlow.Remove(guid);
        }
        #endregion

        #region Plant

        public bool IsPlantModified()
        {
            return _plantFileManager.IsModified();
        }

        /// <summary>
        /// Passes the whole helper dictionary so the plant manager can save every device's project
        /// data along with the plant.
        /// </summary>
        public bool SavePlant(string projectName, Control sender, bool isConfirmAsked, bool isSaveAs, 
            out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            return _plantFileManager.SavePlant(projectName, sender, isConfirmAsked, isSaveAs, out dialogResponseIsCancel,
                out dialogResponseIsNo, _dictGuidDataFlow);
        }

        /// <summary>
        /// Unpacks the plant into a new temporary folder, which the finally block deletes on every
        /// path, including false results and exceptions.
        /// </summary>
        public bool OpenPlant(string projectName, Control sender, out bool dialogResponseIsCancel)
        {
            string unpackingFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(unpackingFolder);
                List<PlantDevice> devices;
                // If the plant manager fails or the user cancels, the method returns before any
                // current helper is touched.
                if (!_plantFileManager.OpenPlant(projectName, sender, unpackingFolder, 
                    out dialogResponseIsCancel, out devices))
                {
                    return false;
                }

                // Old helpers are disposed before the working folder is wiped and refilled for the
                // opened devices.
                ClearGuidDictionary();
                _plantFileManager.SetDevices(devices);

                CreatePlantDataFolder();

                // Each device gets a fresh helper fed from the unpacked subfolder named after its
                // Guid. The loop returns false at the first device whose extras cannot be loaded,
                // and helpers created before it stay registered.
                foreach (PlantDevice plantDevice in devices)
                {
                    DeviceDataFlowHelper dataFlowHelper = CreateDeviceDataFlowHelper(plantDevice.Guid,
                        plantDevice.IdItem);

                    string projectExtrasFolder = Path.Combine(unpackingFolder, plantDevice.Guid.ToString());
                    if (!dataFlowHelper.FillDataFlowFoldersFromProjectExtras(projectExtrasFolder))
                    {
                        return false;
                    }
                }

                return true;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(unpackingFolder);
            }
        }

        /// <summary>
        /// Disposes every helper and unhooks its events inside the loop, then empties the
        /// dictionary in one step after the loop.
        /// </summary>
        private void ClearGuidDictionary()
        {
            foreach (KeyValuePair<Guid, DeviceDataFlowHelper> item in _dictGuidDataFlow)
            {
                //GUI-3447: Non rimuovo l'elemento del dizionario perché sto ciclando.
                DisposeDevice(item.Key, false);
            }
            _dictGuidDataFlow.Clear();
        }

        /// <summary>
        /// Order: helpers are cleared and the current Guid reset, then the plant manager starts a
        /// new plant, then the working folder is emptied.
        /// </summary>
        public void NewPlant()
        {
            ClearEnvironment(true);
            _plantFileManager.NewPlant();
            CreatePlantDataFolder();
        }

        /// <summary>The secondary plant database is the no-device-definition plant's: a plant of files has none.</summary>
        public void NewPlantSecondary()
        {
        }

        /// <summary>.mhz files are the plant database's exchange form: a plant of files neither reads nor writes them.</summary>
        public bool ImportMhz(Control sender, out bool dialogResponseIsCancel)
        {
            return ImportMhzAsynch(out dialogResponseIsCancel);
        }

        public bool ExportMhz(string fileName, Control sender, out bool dialogResponseIsCancel)
        {
            return ExportMhzAsynch(fileName, out dialogResponseIsCancel);
        }

        public bool ImportMhzAsynch(out bool dialogResponseIsCancel)
        {
            dialogResponseIsCancel = false;
            return false;
        }

        public bool ExportMhzAsynch(string fileName, out bool dialogResponseIsCancel)
        {
            dialogResponseIsCancel = false;
            return false;
        }

        public List<PlantDevice> GetDevices()
        {
            return _plantFileManager.GetDevices();
        }

        #endregion

        /// <summary>
        /// With false, helpers stay registered and only the current Guid is reset to Guid.Empty.
        /// </summary>
        public void ClearEnvironment(bool clearDevicesDictionary)
        {
            if (clearDevicesDictionary)
                ClearGuidDictionary();

            ResetCurrentGuid();
        }

        /// <summary>
        /// An unknown Guid is ignored. The cancel and no answers from the dialogs are not passed
        /// back to the caller.
        /// </summary>
        internal void Export(Control parent, Guid guid, bool isConfirmAsked, bool isSaveAs)
        {
            DeviceDataFlowHelper dataFlowHelper = GetDeviceDataFlowHelper(guid);
            if (dataFlowHelper == null)
                return;

            bool dialogResponseIsCancel;
            bool dialogResponseIsNo;

            dataFlowHelper.Export(parent, isConfirmAsked, isSaveAs, out dialogResponseIsCancel,
                out dialogResponseIsNo);
        }
        
        /// <summary>
        /// An unknown Guid is ignored. As with Export, the dialog answers are dropped.
        /// </summary>
        public void SaveProject(Control parent, Guid guid, bool isConfirmAsked, bool isSaveAs)
        {
            if (!ExistsDevice(guid))
                return;

            bool dialogResponseIsCancel;
            bool dialogResponseIsNo;

            _dictGuidDataFlow[guid].Save(parent, isConfirmAsked, isSaveAs, out dialogResponseIsCancel, out dialogResponseIsNo);
        }

        /// <summary>
        /// Takes a Windows Forms control, whereas the other dialog methods take a WPF Control from
        /// System.Windows.Controls. It returns false for an unknown Guid.
        /// </summary>
        public bool Import(System.Windows.Forms.Control parent, Guid guid)
        {
            DeviceDataFlowHelper dataFlowHelper = GetDeviceDataFlowHelper(guid);
            if (dataFlowHelper == null)
                return false;

            return dataFlowHelper.Import(parent);
        }

        /// <summary>
        /// With a project opened, the current device's helper refreshes its name and status.
        /// Otherwise the plant manager refreshes the plant's.
        /// </summary>
        public void UpdateFileNameAndStatus()
        {
            if (IsAProjectOpened())
            {
                DeviceDataFlowHelper dataFlowHelper = GetDeviceDataFlowHelper(_currentGuid);
                dataFlowHelper.UpdateFileNameAndStatus();
            }
            else
                _plantFileManager.UpdateFileNameAndStatus();
        }

        //GUI-988
        public List<string> GetProjectNameWithErrors()
        {
            // Only an explicit false validity counts; null, meaning no result, is skipped. For
            // example, with validities true, null and false, only the third project's name is
            // added, and only if GetProjectName returns true.
            List<string> projectNames = new List<string>();
            foreach (DeviceDataFlowHelper dataFlowHelper in GetDataFlowHelpers())
            {
                bool? isValid = dataFlowHelper.GetProjectValidity();
                string projectName;
                if (isValid != null && !isValid.Value && dataFlowHelper.GetProjectName(out projectName))
                    projectNames.Add(projectName);
            }

            return projectNames;
        }

        //GUI-3249: Finisce qui perché questo metodo è condiviso con il plant.
        public void ChangeLanguage()
        {
            // The plant's file name is reset first, then that of every registered helper, whether
            // current or not.
            _plantFileManager.ResetFileNameWithChecks();

            foreach (KeyValuePair<Guid, DeviceDataFlowHelper> ddfh in _dictGuidDataFlow)
            {
                ddfh.Value.ResetFileNameWithChecks();
            }
        }
    }
}
