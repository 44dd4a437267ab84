/*
 * Holds one device's settings as plain strings, plus a Guid identity and an integer item index,
 * filled either from a database device record or with empty defaults. Identity is the Guid alone:
 * Equals compares only Guid, which the list lookups in PlantXmlManager rely on, and the copy
 * helpers let a stored instance take another's values in place.
 */
using System;

namespace CalraVia.GUIDirector.DataFlow
{
  internal class PlantDevice
  {
    /// <summary>
    /// Copies every field of the database record one to one, including its Guid, so the new object
    /// equals any other PlantDevice built from a record with the same Guid.
    /// </summary>
    internal PlantDevice(CalraVia.PlantDatabaseManager.Device device)
    {
      Guid = device.Guid;
      DeviceId = device.Id;
      DeviceType = device.DeviceType;
      ProjectName = device.ProjectName;
      MacAddress = device.MacAddress;
      PasswordOpen = device.PasswordOpen;
      ServicePack = device.ServicePack;
      IPAddress = device.IPAddress;
      PEEnabled = device.PEEnabled;
      PEBaseAddress = device.PEBaseAddress;
      PELowAddress = device.PELowAddress;
      PEHighAddress = device.PEHighAddress;
      PIEnabled = device.PIEnabled;
      PIBaseAddress = device.PIBaseAddress;
      PILowAddress = device.PILowAddress;
      PIHighAddress = device.PIHighAddress;
      Code = device.Code;
      IdItem = device.IdItem;
    }

    /// <summary>
    /// Empty defaults are Guid.Empty, null for every string and -1 for IdItem; ParseSingleDevice
    /// keeps these for any element missing from the XML.
    /// </summary>
    internal PlantDevice()
    {
      Guid = System.Guid.Empty;
      DeviceId = null;
      DeviceType = null;
      ProjectName = null;
      MacAddress = null;
      PasswordOpen = null;
      ServicePack = null;
      IPAddress = null;
      PEEnabled = null;
      PEBaseAddress = null;
      PELowAddress = null;
      PEHighAddress = null;
      PIEnabled = null;
      PIBaseAddress = null;
      PILowAddress = null;
      PIHighAddress = null;
      Code = null;
      IdItem = -1;
    }

    internal Guid Guid { get; set; }

    internal string DeviceId { get; set; }

    internal string DeviceType { get; set; }

    internal string ProjectName { get; set; }

    internal string MacAddress { get; set; }

    internal string PasswordOpen { get; set; }

    internal string ServicePack { get; set; }

    internal string IPAddress { get; set; }

    internal string PEEnabled { get; set; }
    internal string PEBaseAddress { get; set; }

    internal string PELowAddress { get; set; }

    internal string PEHighAddress { get; set; }

    internal string PIEnabled { get; set; }

    internal string PIBaseAddress { get; set; }

    internal string PILowAddress { get; set; }

    internal string PIHighAddress { get; set; }

    internal string Code { get; set; }

    internal int IdItem { get; set; }

    /// <summary>
    /// Two devices are equal when their Guids match, whatever their other fields hold; a null or
    /// non-PlantDevice argument gives false because the type test fails first.
    /// </summary>
    public override bool Equals(object obj)
    {
      if (!(obj is PlantDevice))
      {
        return false;
      }
      
      var pd = obj as PlantDevice;

      return pd.Guid.Equals(Guid);
    }

    public override int GetHashCode()
    {
      return base.GetHashCode();
    }

    /// <summary>
    /// Makes this instance a full copy of the argument, identity included; CopyAllButGuid is used
    /// instead where the target's identity must stay fixed, as in PlantXmlManager.UpdateDevice.
    /// </summary>
    internal void CopyAll(PlantDevice plantDevice)
    {
      Guid = plantDevice.Guid;
      CopyAllButGuid(plantDevice);
    }

    internal void CopyAllButGuid(PlantDevice plantDevice)
    {
      DeviceId = plantDevice.DeviceId;
      DeviceType = plantDevice.DeviceType;
      ProjectName = plantDevice.ProjectName;
      MacAddress = plantDevice.MacAddress;
      PasswordOpen = plantDevice.PasswordOpen;
      ServicePack = plantDevice.ServicePack;
      IPAddress = plantDevice.IPAddress;

      PEEnabled = plantDevice.PEEnabled;
      PEBaseAddress = plantDevice.PEBaseAddress;

      PELowAddress = plantDevice.PELowAddress;

      PEHighAddress = plantDevice.PEHighAddress;

      PIEnabled = plantDevice.PIEnabled;

      PIBaseAddress = plantDevice.PIBaseAddress;

      PILowAddress = plantDevice.PILowAddress;

      PIHighAddress = plantDevice.PIHighAddress;

      Code = plantDevice.Code;
      IdItem = plantDevice.IdItem;
    }
  }
}
