/*
 * Keeps one shared plant session, in which a plant is a single database identified by a Guid
 * inside a working folder; the constructor empties that folder or creates it. The helper holds the
 * current Guid and sends database work (new, load, import, export) to DatabaseManager. It
 * delegates file-side state (file name, saved/modified flags and the .mhz archive) to
 * NoDeviceDefPlantFileManager. Events raised by the file manager are re-raised through this
 * helper's events of the same name. Instances come only from GetInstance, and Dispose releases the
 * database manager and detaches the file manager.
 */
namespace CalraVia.GUIDirector.DataFlow
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Windows.Controls;
    using System.Xml;
    using GUIMasterCommon;
    using Managers;
    using CalraVia.Core.Utils;
    using CalraVia.PlantDatabaseManager;
    using Telerik.Windows.Controls;
    using SVM.Model;
    using Core.Resources;

    internal class NoDeviceDefPlantDataFlowHelper : IPlantDataFlowHelper
    {
        #region Proprieta' d'istanza e private

        /// <summary>
        /// Guid of the plant database in use, with Guid.Empty meaning none. NewPlant, OpenPlant and
        /// ImportMhz replace it, and SavePlant hands it to the file manager so it can pick the
        /// "{guid}.db" file to archive.
        /// </summary>
        Guid _currentGuid;
        NoDeviceDefPlantFileManager _plantFileManager;
        private static NoDeviceDefPlantDataFlowHelper _instance;
        private static readonly object _lockObj = new object();
        #endregion

        #region Events

        public event EventHandler PlantSaving;
        public event DeviceServicePackMissingEventHandler DeviceServicePackMissing;
        public event ProjectFileStatusChangedEventHandler ProjectFileStatusChanged;
        public event ProjectFileNameChangedEventHandler ProjectFileNameChanged;
        public event ProjectXmlModifiedHandler ProjectXmlModified;
        public event PropertyModifiedHandler ProjectNameModified;
        public event EventHandler PlantSaved;
        public event PlantFileStatusChangedEventHandler PlantFileStatusChanged;
        public event PlantFileNameChangedEventHandler PlantFileNameChanged;
        #endregion

        #region Method

        /// <summary>
        /// Creates the instance lazily under _lockObj, so concurrent first calls build only one
        /// object; that matters because every construction clears the working folder.
        /// </summary>
        internal static NoDeviceDefPlantDataFlowHelper GetInstance()
        {
            lock (_lockObj)
            {
                return _instance ?? (_instance = new NoDeviceDefPlantDataFlowHelper());
            }
        }

        /// <summary>
        /// Drops the reference without taking the lock and without calling Dispose. The next
        /// GetInstance builds a new instance, which clears the working folder again.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        private NoDeviceDefPlantDataFlowHelper()
        {
            LogManager.Log("[NoDeviceDefPlantDataFlowHelper]" + "[NoDeviceDefPlantDataFlowHelper]");

            // The working-folder path comes from substituting the application data folder into the
            // AppAttributes.PathWorking format string.
            string pathWorking = string.Format(AppAttributes.PathWorking, AppFolderManager.AppDataFolder);
            if (Directory.Exists(pathWorking))
            {
                // Cancellazione dei contenuti della cartella 
                BTUtil.ClearFolder(pathWorking, BTUtil.DeleteOptions.OnlyFiles);
            }
            else
            {
                BTUtil.CreateFolder(pathWorking);
            }
            // Checked again after creation: if the folder still does not exist, the constructor
            // logs and throws BTException, so no helper is built without a working folder.
            if (!Directory.Exists(pathWorking))
            {
                LogManager.Log("[NoDeviceDefPlantDataFlowHelper]" + "[NoDeviceDefPlantDataFlowHelper] pathWorking does not exist!");
                throw new CalraVia.Core.Exceptions.BTException();
            }
            BTUtil.CreateFolder(string.Format(AppAttributes.PathWorking2, AppFolderManager.AppDataFolder)); // where the secondary plant's database is made

            // Order matters: the file manager receives the working folder it later archives from
            // and deletes in CleanDBFolder. Its events are wired at once so the first name and
            // status changes are already relayed.
            ResetCurrentGuid();
            _plantFileManager = new NoDeviceDefPlantFileManager(pathWorking);
            AssignPlantFileManagerEvents();
        }

        /// <summary>
        /// Crea un nuovo impianto annullando e ripulendo l'ambiente di lavoro corrente
        /// </summary>
        public void NewPlant()
        {
            // Any previous Guid is cleared before the new one is assigned below, so no path keeps
            // the old plant's Guid.
            if (_currentGuid != Guid.Empty)
            {
                ResetCurrentGuid();
            }
            // The file manager sets its status to NotSaved and its name to the localized unsaved
            // text, raising the status event and then the name event.
            _plantFileManager.NewPlant();
            //  NEW-PDB-INTERFACE: inizializzazione del DB dell'impianto
            SetCurrentGuid(Guid.NewGuid());
            string error;
            // The fresh Guid is used both as the project name (its string form) and as the id of
            // the new database.
            DatabaseManager.GetInstance().VCNewProject(_currentGuid.ToString(), "3.0", _currentGuid, out error);
        }

        /// <summary>
        /// Crea un DB impianto secondario  per il modo configurazione per GUIPersonalization
        /// </summary>

        public void NewPlantSecondary()
        {
            // Builds the VCSecondary database with Guid.Empty as name and id. It leaves
            // _currentGuid and the file manager's name and status untouched.
            DatabaseManager dbmgr = DatabaseManager.GetInstance();
            DatabaseManager.Databases db = DatabaseManager.Databases.VCSecondary;
            string error;
            dbmgr.VCNewProject(db, Guid.Empty.ToString(), "3.0", Guid.Empty, out error);

        }

        /// <summary>
        /// Cancella tutti i file presenti all'interno della cartella dei db dell'impianto in lavorazione
        /// </summary>
        internal void CleanDBFolder()
        {
            // Deletes the working folder itself through SafeDeleteDirectory, not just the files
            // inside it.
            _plantFileManager.CleanDBFolder();
        }

        private void ClosePlant()
        {
            string error;
            DatabaseManager.GetInstance().VCCloseProject(string.Format("{0}.db", _currentGuid), out error);
        }

        public void ResetCurrentGuid()
        {
            _currentGuid = Guid.Empty;
        }

        public void SetCurrentGuid(Guid guid)
        {
            _currentGuid = guid;
        }

        /// <summary>
        /// Releases the DatabaseManager singleton first, then unhooks, disposes and nulls the file
        /// manager. After this, ReleaseInstance is what lets GetInstance build a usable object
        /// again.
        /// </summary>
        public void Dispose()
        {
            DatabaseManager.ReleaseInstance();
            DisposeFileManager();
        }

        public Guid GetCurrentGuid()
        {
            return _currentGuid;
        }

        public bool IsPlantModified()
        {
            // True whenever the Modified flag is set, whether the plant has been saved before or
            // not.
            return _plantFileManager.IsModified();
        }

        public void SetModifiedPlantStatus()
        {
            _plantFileManager.SetModifiedPlantStatus();
        }

        /// <summary>
        /// Makes a temporary extract folder; the file manager shows the open dialog, unzips there
        /// and returns the Guid read from the single extracted file name. The database is then
        /// loaded from that folder. This helper's Guid and the file manager's name and Saved status
        /// change only after the load reports no error. The finally removes the extract folder on
        /// every path, including cancel and exceptions.
        /// </summary>
        public bool OpenPlant(string projectName, Control sender, out bool dialogResponseIsCancel)
        {
            string extractFolder = AppFolderManager.CreateMyTempFolderName();

            try
            {
                BTUtil.CreateFolder(extractFolder);

                Guid guid;
                string fileName;
                if (!_plantFileManager.OpenPlant(projectName, sender, extractFolder, out dialogResponseIsCancel, out guid, out fileName))
                {
                    return false;
                }
                string error;

                // Example: an extracted file "3f2504e0-4f89-11d3-9a0c-0305e82c3301.db" yields that
                // Guid, and this line loads extractFolder\3f2504e0-4f89-11d3-9a0c-0305e82c3301.db.
                DatabaseManager.GetInstance().VCLoadProject(Path.Combine(extractFolder, string.Format("{0}.db", guid)), out error);
                // Any non-empty error text turns into an exception with no message. It leaves the
                // current Guid, file name and status as they were.
                if (!string.IsNullOrEmpty(error))
                {
                    throw new System.Exception();
                }

                if (_currentGuid != Guid.Empty)
                {
                    ResetCurrentGuid();
                }
                SetCurrentGuid(guid);

                // The chosen .mhz path becomes the file name. Setting Saved replaces the whole
                // flag value, so Modified and NotSaved are cleared.
                _plantFileManager.SetFileName(fileName);
                _plantFileManager.SetSavedPlantStatus();

                return true;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(extractFolder);
            }
        }

        public bool SavePlant(string projectName, Control sender, bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            // Passes _currentGuid so the file manager zips exactly "{guid}.db" from the working
            // folder.
            return _plantFileManager.SavePlant(projectName, sender, isConfirmAsked, isSaveAs, out dialogResponseIsCancel, out dialogResponseIsNo, _currentGuid);
        }

        /// <summary>
        /// Takes the Guid of the imported plant from DatabaseManager. Unlike OpenPlant, it leaves
        /// the file manager's name and status unchanged.
        /// </summary>
        public bool ImportMhz(Control sender, out bool dialogResponseIsCancel)
        {
            string fileName = DialogsManager.ImportMhz(out dialogResponseIsCancel);
            if (dialogResponseIsCancel)
            {
                return false;
            }

            Guid guid;
            string error;
            DatabaseManager.GetInstance().VCImportMhz(fileName, out guid, out error);
            if (!string.IsNullOrEmpty(error))
            {
                throw new System.Exception();
            }

            if (_currentGuid != Guid.Empty)
            {
                ResetCurrentGuid();
            }
            SetCurrentGuid(guid);


            return true;
        }

        /// <summary>
        /// Starts the import and returns true once the dialog was not cancelled. True does not mean
        /// the import finished, and _currentGuid is not updated here.
        /// </summary>
        public bool ImportMhzAsynch(out bool dialogResponseIsCancel)
        {
            string fileName = DialogsManager.ImportMhz(out dialogResponseIsCancel);
            if (dialogResponseIsCancel)
            {
                return false;
            }
            DatabaseManager.GetInstance().VCImportMhzAsynch(fileName);
            return true;
        }

            public bool ExportMhz(string fileName, Control sender, out bool dialogResponseIsCancel)
            {
            // A saved plant offers its own archive path in the dialog; otherwise the caller's name
            // is offered. Example: a plant saved as C:\plants\a.mhz proposes C:\plants\a.mhz.
            fileName = _plantFileManager.IsSaved() ? _plantFileManager.FileName : fileName;
            string destFilename = DialogsManager.ExportMhz(fileName, out dialogResponseIsCancel);
            if (dialogResponseIsCancel)
            {
                return false;
            }

            string error;
            // Writes the current database to the chosen destination; a non-empty error becomes an
            // exception. The file manager's name and status are not changed by an export.
            DatabaseManager.GetInstance().VCExportMhz(destFilename, out error);
            if (!string.IsNullOrEmpty(error))
            {
                throw new System.Exception();
            }
            return true;

        }

        /// <summary>
        /// Same dialog logic as ExportMhz, but returns true as soon as the export has been started,
        /// not when it ends.
        /// </summary>
        public bool ExportMhzAsynch(string fileName, out bool dialogResponseIsCancel)
        {
            fileName = _plantFileManager.IsSaved() ? _plantFileManager.FileName : fileName;
            string destFilename = DialogsManager.ExportMhz(fileName, out dialogResponseIsCancel);
            if (dialogResponseIsCancel)
            {
                return false;
            }

            DatabaseManager.GetInstance().VCExportMhzAsynch(destFilename);
            return true;
        }
        #endregion

        #region Plant File Manager Events Handling

        /// <summary>
        /// Unhooks first so repeated calls never attach a handler twice; removing a handler that
        /// was never added is a no-op in C#.
        /// </summary>
        private void AssignPlantFileManagerEvents()
        {
            if (_plantFileManager == null) return;

            UnassignPlantFileManagerEvents();

            _plantFileManager.PlantFileNameChanged += _plantFileManager_PlantFileNameChanged;
            _plantFileManager.PlantFileStatusChanged += _plantFileManager_PlantFileStatusChanged;
            _plantFileManager.PlantSaved += _plantFileManager_PlantSaved;
            _plantFileManager.PlantSaving += _plantFileManager_PlantSaving;
        }

        private void UnassignPlantFileManagerEvents()
        {
            if (_plantFileManager == null) return;

            _plantFileManager.PlantFileNameChanged -= _plantFileManager_PlantFileNameChanged;
            _plantFileManager.PlantFileStatusChanged -= _plantFileManager_PlantFileStatusChanged;
            _plantFileManager.PlantSaved -= _plantFileManager_PlantSaved;
            _plantFileManager.PlantSaving -= _plantFileManager_PlantSaving;
        }

        /// <summary>
        /// Unhooks before disposing so the discarded file manager no longer reaches this helper's
        /// events, then sets the field to null.
        /// </summary>
        private void DisposeFileManager()
        {
            if (_plantFileManager == null) return;

            UnassignPlantFileManagerEvents();

            _plantFileManager.Dispose();
            _plantFileManager = null;
        }

        /// <summary>
        /// The relay handlers forward the file manager's own sender and args, so subscribers see
        /// the file manager as sender, not this helper.
        /// </summary>
        void _plantFileManager_PlantSaving(object sender, EventArgs e)
        {
            if (PlantSaving != null)
                PlantSaving(sender, e);
        }

        void _plantFileManager_PlantSaved(object sender, EventArgs e)
        {
            if (PlantSaved != null)
                PlantSaved(sender, e);
        }

        void _plantFileManager_PlantFileStatusChanged(ProjectStatus projectStatus)
        {
            if (PlantFileStatusChanged != null)
                PlantFileStatusChanged(projectStatus);
        }

        void _plantFileManager_PlantFileNameChanged(string fileName)
        {
            if (PlantFileNameChanged != null)
                PlantFileNameChanged(fileName);
        }

        public void SetModifiedProjectStatus()
        {
            throw new NotImplementedException();
        }

        public void UpdateFileNameAndStatus()
        {
            throw new NotImplementedException();
        }

        public List<string> GetProjectNameWithErrors()
        {
            throw new NotImplementedException();
        }

        public DeviceDataFlowHelper CurrentDeviceDataFlowHelper
        {
            get { throw new NotImplementedException(); }
        }

        public void UpdateDeviceWithDataFromProject(Device device)
        {
            throw new NotImplementedException();
        }

        public void RemoveDevice(Guid guid)
        {
            throw new NotImplementedException();
        }

        public System.Xml.XmlDocument GetPlantXml()
        {
            throw new NotImplementedException();
        }

        public List<ValidationItem> GetValidationItems()
        {
            throw new NotImplementedException();
        }

        public TxtResourceManager GetResourceManager()
        {
            throw new NotImplementedException();
        }

        public DeviceAttributes CurrentDeviceAttribute
        {
            // Always null.
            get { return null; }
        }


        public void ClearEnvironment(bool clearDevicesDictionary)
        {
            throw new NotImplementedException();
        }

        public List<Guid> GetGuids()
        {
            throw new NotImplementedException();
        }

        public DeviceDataFlowHelper GetDeviceDataFlowHelper(Guid guid)
        {
            throw new NotImplementedException();
        }

        public DeviceDataFlowHelper CreateDeviceDataFlowHelper(Guid guid, string deviceId)
        {
            throw new NotImplementedException();
        }

        public bool OpenProject(DeviceDataFlowHelper dataFlowHelper, bool openDefaultProject, out string fileName)
        {
            throw new NotImplementedException();
        }

        public void SetNotSavedProjectStatus()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Does nothing here; the unsaved file name is reset inside the file manager by NewPlant
        /// and by ChangeLanguage.
        /// </summary>
        public void ResetFileName()
        {
        }

        public void SaveProject(Control parent, Guid guid, bool isConfirmAsked, bool isSaveAs)
        {
            throw new NotImplementedException();
        }

        public bool AddDevice(Device device, string fileName, AddDeviceMode addDeviceMode)
        {
            throw new NotImplementedException();
        }

        public void SetProjectName(Guid guid, string projectName)
        {
            throw new NotImplementedException();
        }

        public DeviceDataFlowHelper CloneDataFlowHelper(Guid oldGuid, Guid newGuid)
        {
            throw new NotImplementedException();
        }

        public void SetDeviceDataFlowHelperTemporary(Guid guid, bool isTemporary)
        {
            throw new NotImplementedException();
        }

        public void SetNotConvertedProject()
        {
            throw new NotImplementedException();
        }

        public void SetFileName(string filename)
        {
            throw new NotImplementedException();
        }

        public void SetSavedProjectStatus()
        {
            throw new NotImplementedException();
        }

        public void SetConvertedProject()
        {
            throw new NotImplementedException();
        }

        public bool IsCurrentProjectModified()
        {
            // Always false; plant-level modification is reported by IsPlantModified.
            return false;
        }

        public bool IsCurrentProjectSaved()
        {
            return false;
        }

        public bool Import(System.Windows.Forms.Control parent, Guid guid)
        {
            throw new NotImplementedException();
        }

        public List<PlantDevice> GetDevices()
        {
            throw new NotImplementedException();
        }

        public void ChangeLanguage()
        {
            // Re-localizes the file name only while the NotSaved flag is set. A saved plant keeps
            // its archive path.
            this._plantFileManager.ResetFileNameWithChecks();
        }

        public string GetDeviceLang()
        {
            throw new NotImplementedException();
        }

        public void RemoveFilesFromExchangeFolder()
        {
            throw new NotImplementedException();
        }

        public void SaveExtraToExchangeFolder(string xtrPath, string xtrFileName)
        {
            throw new NotImplementedException();
        }

        public void SetLinguisticGroup()
        {
            throw new NotImplementedException();
        }

        #endregion

    }
}
