/*
 * Declares the event delegate types and the internal contract for a helper that manages a plant
 * and the device projects inside it. Most per-project members take a Guid, while a current
 * selection is kept through SetCurrentGuid, ResetCurrentGuid and GetCurrentGuid, alongside the
 * CurrentDeviceDataFlowHelper and CurrentDeviceAttribute properties. The events split into
 * plant-level ones and project-level ones that also carry the project's Guid. Plant open and save
 * calls and the Mhz import and export calls return a bool and report dialog outcomes through out
 * flags.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Resources;
using CalraVia.PlantDatabaseManager;
using System.Windows.Controls;
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Model;
using System.Xml;
using System.Windows.Forms;

namespace CalraVia.GUIDirector.DataFlow
{
    /// <summary>
    /// Carries only the device type string and no Guid, so a handler cannot tell from its arguments
    /// which project raised it.
    /// </summary>
    internal delegate void DeviceServicePackMissingEventHandler(string deviceType);

    internal delegate void PlantFileNameChangedEventHandler(string fileName);

    internal delegate void PlantFileStatusChangedEventHandler(ProjectStatus projectStatus);
    
    /// <summary>
    /// Same payload as the plant status handler, plus the Guid of the project whose status changed.
    /// </summary>
    internal delegate void ProjectFileStatusChangedEventHandler(ProjectStatus projectStatus, Guid guid);

    internal delegate void ProjectFileNameChangedEventHandler(
        string fileName, Guid guid);

    /// <summary>
    /// Hands over the project's XmlDocument together with a list of path strings for the given
    /// Guid.
    /// </summary>
    internal delegate void ProjectXmlModifiedHandler
        (Guid guid, XmlDocument projectXml, List<string> paths);

    internal delegate void PropertyModifiedHandler(Guid guid, string propertyValue);

    internal delegate void WorkingFolderChangedEventHandler(string newWorkingFolder);

    internal delegate void DevicesListChangedEvent(List<PlantDevice> devices);
    
    internal interface IPlantDataFlowHelper
    {
        event EventHandler PlantSaving;

        event EventHandler PlantSaved;

        event PlantFileStatusChangedEventHandler PlantFileStatusChanged;

        event PlantFileNameChangedEventHandler PlantFileNameChanged;

        event DeviceServicePackMissingEventHandler DeviceServicePackMissing;
        
        event ProjectFileStatusChangedEventHandler ProjectFileStatusChanged;

        event ProjectFileNameChangedEventHandler ProjectFileNameChanged;

        event ProjectXmlModifiedHandler ProjectXmlModified;

        event PropertyModifiedHandler ProjectNameModified;
        
        /// <summary>
        /// Dispose is declared directly rather than inherited from IDisposable, so callers holding
        /// this interface must call it explicitly, and a using statement over the interface type
        /// does not compile.
        /// </summary>
        void Dispose();
        
        void UpdateFileNameAndStatus();

        Guid GetCurrentGuid();

        List<string> GetProjectNameWithErrors();

        DeviceDataFlowHelper CurrentDeviceDataFlowHelper { get; }

        void UpdateDeviceWithDataFromProject(Device device);

        void RemoveDevice(Guid guid);

        XmlDocument GetPlantXml();

        List<ValidationItem> GetValidationItems();

        void SetModifiedProjectStatus();

        void SetCurrentGuid(Guid guid);

        void ResetCurrentGuid();

        TxtResourceManager GetResourceManager();

        DeviceAttributes CurrentDeviceAttribute { get; }

        void ClearEnvironment(bool clearDevicesDictionary);

        List<Guid> GetGuids();

        DeviceDataFlowHelper GetDeviceDataFlowHelper(Guid guid);

        DeviceDataFlowHelper CreateDeviceDataFlowHelper(Guid guid, string deviceId);

        /// <summary>
        /// Implementations must assign fileName on every return path, including when they return
        /// false.
        /// </summary>
        bool OpenProject(
            DeviceDataFlowHelper dataFlowHelper, bool openDefaultProject, out string fileName);

        void SetNotSavedProjectStatus();

        void ResetFileName();
        
        /// <summary>
        /// Takes the WPF Control type and one Guid, so it acts on a single project rather than on
        /// the whole plant.
        /// </summary>
        void SaveProject(System.Windows.Controls.Control parent, Guid guid,  bool isConfirmAsked, 
            bool isSaveAs);
        
        bool AddDevice(
            Device device, string fileName, AddDeviceMode addDeviceMode);

        void SetProjectName(Guid guid, string projectName);
        
        DeviceDataFlowHelper CloneDataFlowHelper(
            Guid oldGuid, Guid newGuid);

        void SetDeviceDataFlowHelperTemporary(Guid guid, bool isTemporary);
        
        void SetNotConvertedProject();
        
        void SetFileName(string filename);

        void SetSavedProjectStatus();

        void SetConvertedProject();

        bool IsCurrentProjectModified();
        
        bool IsCurrentProjectSaved();
        
        /// <summary>
        /// Importa un progetto, un progetto è rappresentato da un impianto
        /// con n device associati.
        /// L'operazione di import aggiunge alla 'main' gli n device.
        /// </summary>
        bool Import(System.Windows.Forms.Control parent, Guid guid);
        
        /// <summary>
        /// Creazione di un nuovo impianto
        /// </summary>
        void NewPlant();

        /// <summary>
        /// Creazione di un nuovo impianto
        /// </summary>
        void NewPlantSecondary();

        /// <summary>
        /// Apre un progetto, un progetto è rappresentato da un impianto
        /// con n device associati.
        /// </summary>
        bool OpenPlant(string projectName,
            System.Windows.Controls.Control sender,
            out bool dialogResponseIsCancel);

        List<PlantDevice> GetDevices();

        /// <summary>
        /// Save del project, un projetto è rappresentato da un impianto
        /// con n device associati.
        /// </summary>
        bool SavePlant(string projectName,
            System.Windows.Controls.Control sender,
           bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo);

        bool IsPlantModified();
        
        void ChangeLanguage();

        string GetDeviceLang();
        
        void RemoveFilesFromExchangeFolder();

        void SaveExtraToExchangeFolder(string xtrPath, string xtrFileName);
        
        void SetLinguisticGroup();

        /// <summary>
        /// Both System.Windows.Controls and System.Windows.Forms are imported, so Control is
        /// written fully qualified; these members take the WPF type, while Import takes the Windows
        /// Forms one.
        /// </summary>
        bool ImportMhz(System.Windows.Controls.Control sender, out bool dialogResponseIsCancel);

        bool ExportMhz(string fileName, System.Windows.Controls.Control sender, out bool dialogResponseIsCancel);

        /// <summary>
        /// The Asynch variants take no parent control but keep the out cancel flag, which must
        /// still be assigned before returning.
        /// </summary>
        bool ImportMhzAsynch(out bool dialogResponseIsCancel);

        bool ExportMhzAsynch(string fileName, out bool dialogResponseIsCancel);
    }
}
