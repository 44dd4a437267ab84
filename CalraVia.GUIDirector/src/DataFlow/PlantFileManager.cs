/*
 * Saves, opens and tracks the state of a plant file, while the device list itself is held in a
 * PlantXmlManager. Saving writes plant.xml and one folder per device Guid, filled by each
 * DeviceDataFlowHelper, into a temporary folder and zips it. Opening unzips a file, checks that
 * plant.xml and each Guid folder exist, and returns the parsed devices. A flag set and the current
 * file name are the shared state, and each change to either is reported through
 * PlantFileStatusChanged or PlantFileNameChanged.
 */
using CalraVia.Core.Exceptions;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIMasterCommon;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using CalraVia.GUIDirector.Utilities;

namespace CalraVia.GUIDirector.DataFlow
{
  internal class PlantFileManager
  {
    internal event EventHandler PlantSaving;
    internal event EventHandler PlantSaved;
    internal event PlantFileStatusChangedEventHandler PlantFileStatusChanged;
    internal event PlantFileNameChangedEventHandler PlantFileNameChanged;
    internal event DeviceServicePackMissingEventHandler DeviceServicePackMissing;

    internal PlantFileManager(string plantXmlFullPath)
    {
      _plantXmlManager = new PlantXmlManager(plantXmlFullPath);
    }

    /// <summary>
    /// Returns true only when the plant was written. Cancel or No at the prompt, Cancel in the file
    /// dialog, or any exception gives false, and the out flags tell which answer caused it. An
    /// unsaved plant, or a Save As, always goes through the file dialog.
    /// </summary>
    internal bool SavePlant(string projectName, Control sender, bool isConfirmAsked, bool isSaveAs,
      out bool dialogResponseIsCancel, out bool dialogResponseIsNo,
      Dictionary<Guid, DeviceDataFlowHelper> dictGuidDataFlow)
    {
      dialogResponseIsCancel = dialogResponseIsNo = false;
      try
      {
        if (sender != null)
        {
          sender.Cursor = Cursors.Wait;
        }

        // _fileName holds a real path only after a save or open; before that it holds the
        // localized not-saved text, so the project name is offered instead.
        var plantFileName = (IsSaved()) ? _fileName : projectName;

        if (isConfirmAsked)
        {
          var filenameWithoutPath = (IsSaved()) ? string.Format("\"{0}\"", Path.GetFileName(_fileName)) : projectName;
          var dialogResult = System.Windows.Forms.MessageBox.Show(Localize.GetString("confirmMessage", filenameWithoutPath),
            AppAttributes.SoftwareFriendlyName.Replace('_', ' '), System.Windows.Forms.MessageBoxButtons.YesNoCancel,
            System.Windows.Forms.MessageBoxIcon.Exclamation);
          switch (dialogResult)
          {
            case System.Windows.Forms.DialogResult.Cancel:
              {
                dialogResponseIsCancel = true;
                return false;
              }
            case System.Windows.Forms.DialogResult.No:
              {
                dialogResponseIsNo = true;
                return false;
              }
          }
        }

        if (!IsSaved() || isSaveAs)
        {
          var savePlantFileName = DialogsManager.SavePlant(plantFileName, out dialogResponseIsCancel);
          if (dialogResponseIsCancel)
          {
            return false;
          }
          plantFileName = savePlantFileName;
        }

        // PlantSaving fires before anything is written and PlantSaved only after the zip succeeds;
        // if writing throws, neither PlantSaved nor the name and status updates happen.
        if (PlantSaving != null)
        {
          PlantSaving(this, null);
        }

        SavePlant(plantFileName, dictGuidDataFlow);

        if (PlantSaved != null)
        {
          PlantSaved(this, null);
        }

        SetFileName(plantFileName);
        SetSavedPlantStatus();

        return true;
      }
      catch
      {
        // Every failure, including one that the private overload has already logged, reaches the
        // caller only as false.
        return false;
      }
      finally
      {
        if (sender != null)
        {
          sender.Cursor = null;
        }
      }
    }

    /// <summary>
    /// Builds the archive contents in a fresh temporary folder: plant.xml from the current device
    /// list, then a folder named by each dictionary key Guid holding that helper's exported extras,
    /// and zips the whole folder to plantFileName. The folder is deleted whether or not this
    /// succeeds; errors are logged and rethrown.
    /// </summary>
    private void SavePlant(string plantFileName, Dictionary<Guid, DeviceDataFlowHelper> dictGuidDataFlow)
    {
      var tempFolder = AppFolderManager.CreateMyTempFolderName();
      try
      {
        BTUtil.CreateFolder(tempFolder);
        _plantXmlManager.SavePlantXml(Path.Combine(tempFolder, "plant.xml"));
        foreach (var item in dictGuidDataFlow)
        {
          var filepathGuid = Path.Combine(tempFolder, item.Key.ToString());
          BTUtil.CreateFolder(filepathGuid);
          item.Value.ExportVariableExtras(filepathGuid);
        }
        // OpenPlant passes the same fixed string to BTUtil.UnzipAll when it reads a file back.
        BTUtil.Zip(plantFileName, "btpltpsw", tempFolder, "*.*");
      }
      catch (Exception ex)
      {
        LogHelper.LogException(ex, "[PlantFileManager][SavePlant]");
        throw;
      }
      finally
      {
        BTUtil.SafeDeleteDirectory(tempFolder);
      }
    }

    /// <summary>
    /// Asks for a file, unzips it into extractFolder, validates and parses it, and makes it the
    /// current saved plant; the parsed devices come back through devices but are not stored in the
    /// manager here. Returns false only when the dialog is cancelled; any failure after that throws
    /// a BTException.
    /// </summary>
    internal bool OpenPlant(string projectName, Control sender, string extractFolder, out bool dialogResponseIsCancel, out List<PlantDevice> devices)
    {
      devices = new List<PlantDevice>();
      dialogResponseIsCancel = false;
      string plantFileName = null;
      var savePlantFileName = DialogsManager.OpenPlant(out dialogResponseIsCancel);
      if (dialogResponseIsCancel)
      {
        return false;
      }
      plantFileName = savePlantFileName;
      try
      {
        BTUtil.CreateFolder(extractFolder);
        BTUtil.UnzipAll(plantFileName, "btpltpsw", extractFolder);

        // Parsing deletes the XML file at the manager's own plant path, not the extracted copy,
        // because ReadPlant is called with removePlantXmlFile set.
        devices = CheckPlantValidity(extractFolder, plantFileName);

        SetFileName(plantFileName);
        // Setting the saved status first matters: SetModifiedPlantStatus below ORs the modified
        // flag onto it, whereas a later SetSavedPlantStatus would wipe that flag.
        SetSavedPlantStatus();

        // DeviceServicePackMissing fires once per distinct DeviceId whose service pack file is
        // missing, carrying that device's DeviceType; each such device still has ServicePack
        // cleared and the plant marked modified, and empty paths are skipped. Example: two devices
        // with DeviceId A and missing files give one event and two cleared paths.
        var deviceTypes = new List<string>();
        foreach (var device in devices)
        {
          if (!string.IsNullOrEmpty(device.ServicePack) && !File.Exists(device.ServicePack))
          {
            device.ServicePack = null;
            SetModifiedPlantStatus();
            if (!deviceTypes.Contains(device.DeviceId))
            {
              deviceTypes.Add(device.DeviceId);
              if (DeviceServicePackMissing != null)
              {
                DeviceServicePackMissing(device.DeviceType);
              }
            }
          }
        }
        deviceTypes.Clear();
        return true;
      }
      catch (Exception ex)
      {
        // BTExceptions from validation pass through with their specific message; any other error,
        // such as a bad archive or malformed XML, is replaced by the generic corrupted-plant
        // message naming the file.
        if (ex is BTException)
        {
          throw ex;
        }
        throw new BTException(string.Format(Localize.GetString("err.plantCorrupted"), plantFileName));
      }
    }

    internal void NewPlant()
    {
      ResetDevices();
      SetNotSavedPlantStatus();
      ResetFileName();
    }

    private List<PlantDevice> CheckPlantValidity(string plantFolder, string fileName)
    {
      var plantXml = Path.Combine(plantFolder, "plant.xml");
      if (!File.Exists(plantXml))
      {
        throw new BTException(string.Format(Localize.GetString("err.plantCorruptedNoPlantXml"), fileName, "plant.xml"));
      }
      var devices = _plantXmlManager.ReadPlant(Path.Combine(plantFolder, "plant.xml"), true);
      foreach (var device in devices)
      {
        var deviceGuidFolder = Path.Combine(plantFolder, device.Guid.ToString());
        if (!Directory.Exists(deviceGuidFolder))
        {
          throw new BTException(string.Format(Localize.GetString("err.plantCorruptedNoGuidFolder"), fileName, deviceGuidFolder));
        }
      }
      return devices;
    }

    internal void SetDevices(List<PlantDevice> devices)
    {
      _plantXmlManager.SetDevices(devices);
    }

    internal void ResetDevices()
    {
      SetDevices(new List<PlantDevice>());
    }

    internal List<PlantDevice> GetDevices()
    {
      return _plantXmlManager.GetDevices();
    }

    internal void Dispose()
    {
      DisposePlantXmlManager();
    }

    /// <summary>
    /// Flag tests: after a save followed by an edit the status is SavedPlant | ModifiedPlant, so
    /// IsSaved and IsModified are both true.
    /// </summary>
    internal bool IsModified()
    {
      return (_plantStatus & ProjectStatus.ModifiedPlant) == ProjectStatus.ModifiedPlant;
    }

    internal bool IsSaved()
    {
      return (_plantStatus & ProjectStatus.SavedPlant) == ProjectStatus.SavedPlant;
    }

    internal void ResetFileNameWithChecks()
    {
      if ((_plantStatus & ProjectStatus.NewPlant) == ProjectStatus.NewPlant)
      {
        ResetFileName();
      }
    }

    internal void SetFileName(string fileName)
    {
      _fileName = fileName;
      RaisePlantFileNameChanged();
    }

    internal void ResetFileName()
    {
      _fileName = Localize.GetString("plantNotSaved");
      RaisePlantFileNameChanged();
    }

    /// <summary>
    /// Assignment rather than OR: this setter and SetSavedPlantStatus discard every other flag,
    /// while the modified setters below add or remove only their own bit.
    /// </summary>
    internal void SetNotSavedPlantStatus()
    {
      _plantStatus = ProjectStatus.NewPlant;
      RaisePlantFileStatusChanged();
    }

    internal void SetSavedPlantStatus()
    {
      _plantStatus = ProjectStatus.SavedPlant;
      RaisePlantFileStatusChanged();
    }

    internal void SetModifiedPlantStatus()
    {
      _plantStatus |= ProjectStatus.ModifiedPlant;
      RaisePlantFileStatusChanged();
    }

    internal void ResetModifiedPlantStatus()
    {
      _plantStatus &= ~ProjectStatus.ModifiedPlant;
      RaisePlantFileStatusChanged();
    }

    private void RaisePlantFileNameChanged()
    {
      if (PlantFileNameChanged != null)
      {
        PlantFileNameChanged(_fileName);
      }
    }

    private void RaisePlantFileStatusChanged()
    {
      if (PlantFileStatusChanged != null)
      {
        PlantFileStatusChanged(_plantStatus);
      }
    }

    internal void UpdateFileNameAndStatus()
    {
      RaisePlantFileNameChanged();
      RaisePlantFileStatusChanged();
    }

    internal void RemoveDevice(Guid guid)
    {
      _plantXmlManager.RemoveDevice(guid);
      SetModifiedPlantStatus();
    }

    internal void AddDevice(PlantDevice pdevice)
    {
      _plantXmlManager.AddDevice(pdevice);
      SetModifiedPlantStatus();
    }

    internal void UpdateDevice(PlantDevice plantDevice)
    {
      _plantXmlManager.UpdateDevice(plantDevice);
      SetModifiedPlantStatus();
    }

    internal System.Xml.XmlDocument GetPlantXml()
    {
      return _plantXmlManager.GetPlantXml();
    }

    private void DisposePlantXmlManager()
    {
      if (_plantXmlManager == null)
      {
        return;
      }
      _plantXmlManager.Dispose();
      _plantXmlManager = null;
    }

    private PlantXmlManager _plantXmlManager;
    private ProjectStatus _plantStatus;
    private string _fileName;
  }
}
