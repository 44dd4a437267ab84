/*
 * Holds the project of one device. Its working folder sits under the plant data folder and is
 * named by the device guid. Alongside it are a temporary exchange folder and a ProjectXmlManager
 * that holds the project XML in memory. Opening unpacks a .prj, or converts a foreign file, into
 * the working folder and loads project.xml. Saving writes project.xml back, packs each working
 * subfolder as an extra and zips the extras into the .prj. The file name and status reach
 * listeners through events tagged with the guid, and the exchange folder is repacked on demand for
 * a download. Dispose deletes both folders.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Model;

namespace CalraVia.GUIDirector.DataFlow
{
    /// <summary>
    /// The project of one device of the plant. The project file (.prj) is an archive of extras (.xtz), one per dir;
    /// the extras are kept unpacked in the device's working folder (plantData/guid/dir), the project XML in the
    /// project extra's dir. The exchange folder holds the extras packed for a download.
    /// </summary>
    internal partial class DeviceDataFlowHelper
    {
        private const string ProjectXmlFileName = "project.xml";

        /// <summary>
        /// Identifies the device to listeners: every event passes it, so one handler can serve all
        /// devices of the plant.
        /// </summary>
        private readonly Guid _guid;
        private readonly DeviceAttributes _deviceAttributes;
        /// <summary>
        /// Each device gets its own subfolder, named after its guid, so devices with different
        /// guids keep their extras apart.
        /// </summary>
        private readonly string _workingFolder;
        /// <summary>
        /// Only a name here: the exchange methods create the folder before they write into it.
        /// </summary>
        private readonly string _exchangeFolder;
        private readonly ProjectXmlManager _projectXmlManager;
        /// <summary>
        /// Starts as NotSaved; the Saved and Modified flags are combined bitwise in the status
        /// methods.
        /// </summary>
        private ProjectStatus _projectStatus = ProjectStatus.NotSaved;
        private string _fileName;

        internal event ProjectFileNameChangedEventHandler ProjectFileNameChanged;
        internal event ProjectFileStatusChangedEventHandler ProjectFileStatusChanged;
        internal event ProjectXmlModifiedHandler ProjectXmlModified;
        internal event PropertyModifiedHandler ProjectNameModified;

        internal DeviceDataFlowHelper(string plantDataFolder, Guid guid, DeviceAttributes deviceAttributes)
        {
            _guid = guid;
            _deviceAttributes = deviceAttributes;
            _workingFolder = Path.Combine(plantDataFolder, guid.ToString());
            _exchangeFolder = AppFolderManager.CreateMyTempFolderName();
            _projectXmlManager = new ProjectXmlManager(deviceAttributes);
            // Events from the manager are raised again with this helper's guid; the guid that the
            // manager passes is ignored.
            _projectXmlManager.ProjectXmlModified += (g, xml, paths) => { if (ProjectXmlModified != null) ProjectXmlModified(_guid, xml, paths); };
            _projectXmlManager.ProjectNameModified += (g, name) => { if (ProjectNameModified != null) ProjectNameModified(_guid, name); };
            // The working folder exists from construction, so the export methods can list its
            // subfolders.
            BTUtil.CreateFolder(_workingFolder);
        }

        /// <summary>A device being dragged or pasted, not yet part of the plant: it is not validated.</summary>
        internal bool IsTemporary { get; set; }

        /// <summary>The project is another format converted on opening: saving it writes a new .prj.</summary>
        internal bool IsConverted { get; private set; }

        internal string GetWorkingFolder
        {
            get { return _workingFolder; }
        }

        internal string GetProjectExtraDir
        {
            // The subfolder of the working folder that holds project.xml and is packed as the
            // project's own extra.
            get { return _deviceAttributes.ExtrasDefinition.ProjectDefinition.ProjectXmlDir; }
        }

        private string ProjectXmlPath
        {
            // For example, working folder plantData/g and project dir proj give
            // plantData/g/proj/project.xml.
            get { return Path.Combine(Path.Combine(_workingFolder, GetProjectExtraDir), ProjectXmlFileName); }
        }

        internal Guid GetGuid() { return _guid; }
        internal DeviceAttributes GetDeviceAttributes() { return _deviceAttributes; }
        internal DeviceTypeIdentifier GetDeviceType() { return _deviceAttributes.DeviceType; }
        internal TxtResourceManager GetResourceManager() { return _deviceAttributes.ResManager; }

        #region project XML
        internal XmlDocument GetProjectXml() { return _projectXmlManager.GetProjectXml(); }
        internal bool GetProjectName(out string projectName) { return _projectXmlManager.GetProjectName(out projectName); }
        internal string GetDeviceLang() { return _projectXmlManager.GetDeviceLang(); }
        internal string GetTimeZone() { return _projectXmlManager.GetTimeZone(); }
        internal void SetLinguisticGroup() { _projectXmlManager.SetLinguisticGroup(); }
        internal void SetProjectValidity(bool isValid) { _projectXmlManager.SetProjectValidity(isValid); }
        internal bool? GetProjectValidity() { return _projectXmlManager.GetProjectValidity(); }
        internal bool GetPEEnabled(out string value) { return _projectXmlManager.GetPEEnabled(out value); }
        internal bool GetPEBaseAddress(out string value) { return _projectXmlManager.GetPEBaseAddress(out value); }
        internal bool GetPELowAddress(out string value) { return _projectXmlManager.GetPELowAddress(out value); }
        internal bool GetPEHighAddress(out string value) { return _projectXmlManager.GetPEHighAddress(out value); }
        internal bool GetPIEnabled(out string value) { return _projectXmlManager.GetPIEnabled(out value); }
        internal bool GetPIBaseAddress(out string value) { return _projectXmlManager.GetPIBaseAddress(out value); }
        internal bool GetPILowAddress(out string value) { return _projectXmlManager.GetPILowAddress(out value); }
        internal bool GetPIHighAddress(out string value) { return _projectXmlManager.GetPIHighAddress(out value); }

        internal void SetProjectXml(XmlDocument projectXml)
        {
            _projectXmlManager.SetProjectXml(projectXml);
        }

        internal void SetProjectName(string projectName)
        {
            // The status becomes modified only when the manager returns true.
            if (_projectXmlManager.SetProjectName(projectName))
                SetModifiedProjectStatus();
        }
        #endregion

        #region opening
        internal bool TryOpenDefaultPrj(string projectName)
        {
            // The default project is opened from the device's files and then detached from that
            // file: the file name becomes the project name and the status becomes NotSaved.
            if (!TryOpenPrjFile(_deviceAttributes.DefaultProjectFullPath, projectName))
                return false;
            ResetFileName();
            SetNotSavedProjectStatus();
            return true;
        }

        internal bool TryOpenPrjFile(string fileName)
        {
            return TryOpenPrjFile(fileName, null);
        }

        /// <summary>Unpacks the project file into the working folder; the project takes the name given, if any.</summary>
        internal bool TryOpenPrjFile(string fileName, string projectName)
        {
            // Each open works in its own temporary folder, which is deleted in the finally block
            // whether the open succeeds, fails or throws.
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(tmpFolder);
                // Files with the classic project extension are unpacked with the project password;
                // any other extension goes through the conversion path.
                if (!AppAttributes.IsClassicProjectExtension(fileName))
                {
                    if (!TryConvertProjectFile(fileName, tmpFolder))
                        return false;
                }
                else
                {
                    // A classic .prj holds extras at its root;
                    // FillDataFlowFoldersFromProjectExtras unpacks each one into the working
                    // folder.
                    BTUtil.UnzipAll(fileName, AppAttributes.ProjectPassword, tmpFolder);
                    if (!FillDataFlowFoldersFromProjectExtras(tmpFolder))
                        return false;
                }
                // The file name and the Saved status are set only after the working folder holds a
                // loaded project.
                SetFileName(fileName);
                SetSavedProjectStatus();
                // A name given here goes straight to the manager, so unlike SetProjectName above
                // it does not mark the project modified.
                if (projectName != null)
                    _projectXmlManager.SetProjectName(projectName);
                return true;
            }
            catch (Exception ex)
            {
                // Exceptions are logged and turned into false, so callers only need to test the
                // result.
                LogHelper.LogException(ex, "[DeviceDataFlowHelper][TryOpenPrjFile]");
                return false;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }

        /// <summary>Unpacks each extra (.xtz) of the folder into the working folder and reads the project XML from the project's extra.</summary>
        internal bool FillDataFlowFoldersFromProjectExtras(string folder)
        {
            if (!Directory.Exists(folder))
                return false;
            // The working folder is cleared before unpacking, so no extras of the previous project
            // remain beside the new ones.
            BTUtil.ClearFolder(_workingFolder);
            BTUtil.CreateFolder(_workingFolder);
            foreach (string extraFile in Directory.GetFiles(folder, "*." + AppAttributes.Extension))
            {
                // Each extra names its own target dir in its XML info, and that dir under the
                // working folder receives the extra's content.
                var extraInfo = new BTFileInfo(extraFile, AppAttributes.ExtraPassword);
                extraInfo.CreateExtraXMLFileInfo();
                ExtraFileManager.GetExtraContent(extraInfo, Path.Combine(_workingFolder, extraInfo.ExtraXmlInfo.Dir), AppAttributes.ExtraPassword);
            }
            return LoadProjectXml();
        }

        /// <summary>Makes the working folder's project.xml the current project; false without one.</summary>
        private bool LoadProjectXml()
        {
            // Returning false here makes the open fail even though the files were unpacked.
            if (!File.Exists(ProjectXmlPath))
                return false;
            var projectXml = new XmlDocument();
            projectXml.Load(ProjectXmlPath);
            _projectXmlManager.SetProjectXml(projectXml);
            return true;
        }

        /// <summary>Opens a project file in place of the current project (reverse import of a single-device application).</summary>
        internal bool Import(System.Windows.Forms.Control parent)
        {
            bool cancel;
            string fileName = DialogsManager.OpenPrj(out cancel);
            // A cancelled dialog or a failed open leaves the status unchanged. A successful import
            // is marked modified, so the replaced project counts as having unsaved changes.
            if (cancel || !TryOpenPrjFile(fileName))
                return false;
            SetModifiedProjectStatus();
            return true;
        }
        #endregion

        #region saving
        /// <summary>Writes the project XML into its extra's dir and packs each dir of the working folder as an extra into the folder.</summary>
        internal void ExportVariableExtras(string folder)
        {
            // project.xml is rewritten from the XML in memory first, so the packed project extra
            // holds the current edits.
            BTUtil.CreateFolder(Path.GetDirectoryName(ProjectXmlPath));
            GetProjectXml().Save(ProjectXmlPath);
            // Each top-level subfolder of the working folder becomes one extra, named by the
            // subfolder's name; files directly in the working folder are not packed.
            foreach (string extraDir in Directory.GetDirectories(_workingFolder))
                ExtraFileManager.BuildExtraFile(extraDir, folder, AppAttributes.ExtraPassword, Path.GetFileName(extraDir));
        }

        internal void Save(System.Windows.Controls.Control parent, bool isConfirmAsked, bool isSaveAs,
            out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            // A file name is asked for on Save As, when the project is not saved, and when it was
            // converted from another format, so a converted project is written to a new .prj.
            string fileName = SaveTo(isConfirmAsked, isSaveAs || !IsSaved() || IsConverted, out dialogResponseIsCancel, out dialogResponseIsNo);
            // A null name means the user answered No or Cancel: nothing was written and the file
            // name and status stay as they were.
            if (fileName == null)
                return;
            // Once the project is written as a .prj, it is no longer treated as converted.
            SetNotConvertedProject();
            SetFileName(fileName);
            SetSavedProjectStatus();
        }

        /// <summary>Writes the project into a file that the user chooses; the project keeps its own file.</summary>
        internal void Export(System.Windows.Controls.Control parent, bool isConfirmAsked, bool isSaveAs,
            out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            // Always asks for a file name and leaves the file name, the status and the converted
            // flag untouched.
            SaveTo(isConfirmAsked, true, out dialogResponseIsCancel, out dialogResponseIsNo);
        }

        private string SaveTo(bool isConfirmAsked, bool askFileName, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            // Both outputs start false, so a save without confirmation reports neither answer.
            dialogResponseIsCancel = dialogResponseIsNo = false;
            if (isConfirmAsked)
            {
                // Yes continues. No and Cancel both stop the save, and the two outputs tell the
                // caller which one it was.
                var answer = System.Windows.Forms.MessageBox.Show(
                    Localization.Localize.GetString("confirmMessage", Path.GetFileName(_fileName)),
                    AppAttributes.SoftwareFriendlyName.Replace('_', ' '), System.Windows.Forms.MessageBoxButtons.YesNoCancel);
                dialogResponseIsCancel = answer == System.Windows.Forms.DialogResult.Cancel;
                dialogResponseIsNo = answer == System.Windows.Forms.DialogResult.No;
                if (dialogResponseIsCancel || dialogResponseIsNo)
                    return null;
            }
            // Without asking, the current file name is reused.
            string fileName = _fileName;
            if (askFileName)
            {
                // The dialog proposes the project name; cancelling it sets dialogResponseIsCancel
                // and stops the save.
                fileName = DialogsManager.SavePrj(_projectXmlManager.GetProjectNameOrDefault(), out dialogResponseIsCancel);
                if (dialogResponseIsCancel)
                    return null;
            }
            WritePrjFile(fileName);
            return fileName;
        }

        private void WritePrjFile(string fileName)
        {
            // The extras are staged in a temporary folder and zipped from there. The folder is
            // removed even when packing throws, and the exception then reaches the caller.
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(tmpFolder);
                ExportVariableExtras(tmpFolder);
                // Zips every file staged in the temporary folder with the project password.
                BTUtil.Zip(fileName, AppAttributes.ProjectPassword, tmpFolder, "*.*");
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }
        #endregion

        #region exchange folder (download)
        /// <summary>Packs the extras of the working folder into the exchange folder; the project's own extra only when asked.</summary>
        internal void CreateExtrasInExchangeFolder(bool includeProjectExtra)
        {
            // The exchange folder is emptied first so that it holds only this download's extras.
            RemoveFilesFromExchangeFolder();
            ExportVariableExtras(_exchangeFolder);
            // ExportVariableExtras packs the project dir like every other dir, so its extra
            // (project dir plus the extra extension) is deleted again when it is not wanted.
            if (!includeProjectExtra)
                BTUtil.SafeDeleteFile(Path.Combine(_exchangeFolder, GetProjectExtraDir + "." + AppAttributes.Extension));
        }

        internal void CreateProjectExtraInExchange()
        {
            BTUtil.CreateFolder(_exchangeFolder);
            // Writes project.xml as ExportVariableExtras does, but packs only the project dir, so
            // the other extras already in the exchange folder stay in place.
            BTUtil.CreateFolder(Path.GetDirectoryName(ProjectXmlPath));
            GetProjectXml().Save(ProjectXmlPath);
            ExtraFileManager.BuildExtraFile(Path.GetDirectoryName(ProjectXmlPath), _exchangeFolder, AppAttributes.ExtraPassword, GetProjectExtraDir);
        }

        internal void SaveExtraToExchangeFolder(string xtrPath, string xtrFileName)
        {
            BTUtil.CreateFolder(_exchangeFolder);
            // Overwrites any extra of the same name that is already in the exchange folder.
            File.Copy(Path.Combine(xtrPath, xtrFileName), Path.Combine(_exchangeFolder, xtrFileName), true);
        }

        internal void RemoveFilesFromExchangeFolder()
        {
            // Deleting and then recreating the folder leaves it empty but existing.
            BTUtil.SafeDeleteDirectory(_exchangeFolder);
            BTUtil.CreateFolder(_exchangeFolder);
        }

        internal List<BTFileInfo> GetBTFileInfoListForDownload()
        {
            var files = new List<BTFileInfo>();
            // When there is no exchange folder yet, the result is an empty list, not an error.
            if (!Directory.Exists(_exchangeFolder))
                return files;
            foreach (string file in Directory.GetFiles(_exchangeFolder, "*." + AppAttributes.Extension))
            {
                var info = new BTFileInfo(file, AppAttributes.ExtraPassword);
                // Reads each extra's XML info so that every entry of the download list carries it.
                info.CreateExtraXMLFileInfo();
                files.Add(info);
            }
            return files;
        }
        #endregion

        #region file name and status
        /// <summary>
        /// The status is a set of flags: for example, with Saved | Modified both IsSaved and
        /// IsModified are true, and ResetModifiedProjectStatus then leaves Saved alone.
        /// </summary>
        internal bool IsModified() { return (_projectStatus & ProjectStatus.Modified) == ProjectStatus.Modified; }
        internal bool IsSaved() { return (_projectStatus & ProjectStatus.Saved) == ProjectStatus.Saved; }

        internal void SetFileName(string fileName)
        {
            _fileName = fileName;
            RaiseFileNameChanged();
        }

        internal void ResetFileName()
        {
            // The shown name becomes the project name, or the manager's default name.
            SetFileName(_projectXmlManager.GetProjectNameOrDefault());
        }

        /// <summary>A project never saved takes the name of the project in the current language.</summary>
        internal void ResetFileNameWithChecks()
        {
            if (!IsSaved())
                ResetFileName();
        }

        internal void SetNotSavedProjectStatus() { SetStatus(ProjectStatus.NotSaved); }
        /// <summary>
        /// Assigns the status outright instead of combining it, so earlier flags such as Modified
        /// are replaced.
        /// </summary>
        internal void SetSavedProjectStatus() { SetStatus(ProjectStatus.Saved); }
        /// <summary>
        /// ORs Modified into the current status, so a saved project stays saved while it is
        /// modified.
        /// </summary>
        internal void SetModifiedProjectStatus() { SetStatus(_projectStatus | ProjectStatus.Modified); }
        internal void ResetModifiedProjectStatus() { SetStatus(_projectStatus & ~ProjectStatus.Modified); }
        internal void SetConvertedProject() { IsConverted = true; }
        internal void SetNotConvertedProject() { IsConverted = false; }

        /// <summary>
        /// Sends the current file name and status to listeners again without changing either.
        /// </summary>
        internal void UpdateFileNameAndStatus()
        {
            RaiseFileNameChanged();
            RaiseStatusChanged();
        }

        private void SetStatus(ProjectStatus status)
        {
            _projectStatus = status;
            RaiseStatusChanged();
        }

        private void RaiseFileNameChanged()
        {
            if (ProjectFileNameChanged != null)
                ProjectFileNameChanged(_fileName, _guid);
        }

        private void RaiseStatusChanged()
        {
            if (ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(_projectStatus, _guid);
        }
        #endregion

        /// <summary>A copy for another device of the plant: the same project, not saved (the caller copies the working folder).</summary>
        internal DeviceDataFlowHelper Clone(Guid newGuid)
        {
            // The clone's working folder is a sibling named after the new guid, in the same plant
            // data folder. It has no file name, is not converted and keeps the default NotSaved
            // status.
            var clone = new DeviceDataFlowHelper(Path.GetDirectoryName(_workingFolder), newGuid, _deviceAttributes);
            // The clone gets this project's XML only when there is one; otherwise it has no
            // project XML.
            if (GetProjectXml() != null)
                clone._projectXmlManager.SetProjectXml(GetProjectXml());
            clone.IsTemporary = IsTemporary;
            return clone;
        }

        internal void Dispose()
        {
            // Deletes the working and exchange folders, so any extras that were not saved are
            // lost.
            BTUtil.SafeDeleteDirectory(_workingFolder);
            BTUtil.SafeDeleteDirectory(_exchangeFolder);
        }
    }
}
