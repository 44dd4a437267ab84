/*
 * Keeps the plant's device list in memory and converts it to and from a plant XML document, whose
 * root holds one device element per device with one child element per field. Lookups, adds,
 * removes and updates all match devices by Guid through PlantDevice.Equals, so a list filled
 * through AddDevice or SetDevices holds at most one entry per Guid. The path given at construction
 * is the default target for SavePlant and ReadPlant, and it is the file that RemovePlantXmlFile
 * deletes.
 */
using CalraVia.Core.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace CalraVia.GUIDirector.DataFlow
{
  internal class PlantXmlManager
  {
    private const string _plantDeviceIdItemTag = "idItem";
    private const string plantTag = "plant";
    private const string deviceTag = "device";

    internal PlantXmlManager(string plantXmlFullPath)
    {
      _plantXmlFullPath = plantXmlFullPath;
      _devices = new List<PlantDevice>();
    }

    internal XmlDocument GetPlantXml()
    {
      return CreatePlantXml();
    }

    internal void SavePlant()
    {
      SavePlantXml(_plantXmlFullPath);
    }

    internal void SavePlantXml(string fileName)
    {
      var doc = CreatePlantXml();
      doc.Save(fileName);
    }

    /// <summary>
    /// Builds a fresh document on each call from the current list, in list order; an empty list
    /// gives just the empty plant root.
    /// </summary>
    internal XmlDocument CreatePlantXml()
    {
      var doc = new XmlDocument();

      var xmlPlantString = string.Format("<{0}></{0}>", plantTag);
      doc.LoadXml(xmlPlantString);

      foreach (var dev in GetDevices())
      {
        doc.DocumentElement.AppendChild(CreateSingleDeviceNode(doc, dev));
      }
      return doc;
    }

    /// <summary>
    /// Parses every plant/device element of the given file into a new list without touching the
    /// in-memory list. The XML file at the constructor path, not plantFileName, is deleted only
    /// after all devices parse, so a parse error leaves it in place.
    /// </summary>
    internal List<PlantDevice> ReadPlant(string plantFileName, bool removePlantXmlFile)
    {
      var plantDevices = new List<PlantDevice>();
      var doc = new XmlDocument();
      // With no resolver, external entities and DTDs referenced by the file are not fetched.
      doc.XmlResolver = null;
      doc.Load(plantFileName);

      var selector = string.Format("{0}/{1}", plantTag, deviceTag);
      var deviceNodeList = doc.SelectNodes(selector);
      // Should SelectNodes give null, an empty list returns here, before the file deletion step.
      if (deviceNodeList == null)
      {
        return plantDevices;
      }
      foreach (XmlNode deviceNode in deviceNodeList)
      {
        plantDevices.Add(ParseSingleDevice(deviceNode));
      }
      if (removePlantXmlFile)
      {
        RemovePlantXmlFile();
      }
      return plantDevices;
    }

    /// <summary>
    /// Clears or recreates the list, then adds each device through AddDevice, so among devices
    /// sharing a Guid only the first is kept.
    /// </summary>
    internal void SetDevices(List<PlantDevice> devices)
    {
      SafeClearDevices();

      foreach (var pd in devices)
        AddDevice(pd);
    }

    /// <summary>
    /// Returns the live list itself; PlantFileManager.GetDevices hands this same list to its
    /// callers.
    /// </summary>
    internal List<PlantDevice> GetDevices()
    {
      return _devices;
    }

    internal List<PlantDevice> ReadPlant(bool removePlantXmlFile)
    {
      return ReadPlant(_plantXmlFullPath, removePlantXmlFile);
    }

    internal void AddDevice(PlantDevice pdevice)
    {
      if (GetDevices().Contains(pdevice))
      {
        return;
      }
      _devices.Add(pdevice);
    }

    internal void RemoveDevice(PlantDevice pdevice)
    {
      if (!_devices.Contains(pdevice))
      {
        return;
      }
      _devices.Remove(pdevice);
    }

    /// <summary>
    /// Builds a probe device carrying only the Guid; because Equals compares Guids, Contains and
    /// Remove find the stored device with that Guid.
    /// </summary>
    internal void RemoveDevice(Guid guid)
    {
      RemoveDevice(new PlantDevice { Guid = guid });
    }

    /// <summary>
    /// Copies every field except Guid onto the stored instance in place, so other holders of that
    /// instance see the new values; a device whose Guid is not in the list is ignored.
    /// </summary>
    internal void UpdateDevice(PlantDevice plantDevice)
    {
      if (!_devices.Contains(plantDevice))
        return;

      var pd = _devices.First(p => p.Guid == plantDevice.Guid);
      pd.CopyAllButGuid(plantDevice);
    }

    /// <summary>
    /// After this the list is null and GetDevices returns null until SetDevices creates a new list.
    /// </summary>
    internal void Dispose()
    {
      if (_devices == null)
      {
        return;
      }
      _devices.Clear();
      _devices = null;
    }

    /// <summary>
    /// Any child element that is missing keeps the default from the parameterless constructor
    /// (Guid.Empty, null, IdItem -1). A guid or idItem whose text cannot be parsed throws, which
    /// OpenPlant turns into its corrupted-plant error. Element names must stay in step with
    /// CreateSingleDeviceNode.
    /// </summary>
    private static PlantDevice ParseSingleDevice(XmlNode deviceNode)
    {
      var pd = new PlantDevice();
      var node = deviceNode.SelectSingleNode("guid");
      if (node != null)
      {
        pd.Guid = new Guid(node.InnerText);
      }
      node = deviceNode.SelectSingleNode("id");
      if (node != null)
      {
        pd.DeviceId = node.InnerText;
      }
      node = deviceNode.SelectSingleNode(_plantDeviceIdItemTag);
      if (node != null)
      {
        pd.IdItem = int.Parse(node.InnerText);
      }
      node = deviceNode.SelectSingleNode("code");
      if (node != null)
      {
        pd.Code = node.InnerText;
      }
      node = deviceNode.SelectSingleNode("deviceType");
      if (node != null)
      {
        pd.DeviceType = node.InnerText;
      }
      node = deviceNode.SelectSingleNode("projectName");
      if (node != null)
      {
        pd.ProjectName = node.InnerText;
      }
      node = deviceNode.SelectSingleNode("macAddress");
      if (node != null)
      {
        pd.MacAddress = node.InnerText;
      }
      node = deviceNode.SelectSingleNode("passwordOpen");
      if (node != null)
      {
        pd.PasswordOpen = node.InnerText;
      }
      node = deviceNode.SelectSingleNode("servicePack");
      if (node != null)
      {
        pd.ServicePack = node.InnerText;
      }

      node = deviceNode.SelectSingleNode("PEEnabledTag");
      if (node != null)
      {
        pd.PEEnabled = node.InnerText;
      }
      node = deviceNode.SelectSingleNode("PEBaseAddressTag");
      if (node != null)
      {
        pd.PEBaseAddress = node.InnerText;
      }

      node = deviceNode.SelectSingleNode("PELowAddressTag");
      if (node != null)
      {
        pd.PELowAddress = node.InnerText;
      }
      node = deviceNode.SelectSingleNode("PEHighAddressTag");
      if (node != null)
      {
        pd.PEHighAddress = node.InnerText;
      }

      node = deviceNode.SelectSingleNode("PIEnabledTag");
      if (node != null)
      {
        pd.PIEnabled = node.InnerText;
      }

      node = deviceNode.SelectSingleNode("PIBaseAddressTag");
      if (node != null)
      {
        pd.PIBaseAddress = node.InnerText;
      }

      node = deviceNode.SelectSingleNode("PILowAddressTag");
      if (node != null)
      {
        pd.PILowAddress = node.InnerText;
      }

      node = deviceNode.SelectSingleNode("PIHighAddressTag");
      if (node != null)
      {
        pd.PIHighAddress = node.InnerText;
      }

      return pd;
    }

    private void RemovePlantXmlFile()
    {
      BTUtil.SafeDeleteFile(_plantXmlFullPath);
    }

    /// <summary>
    /// Writes each field as a child element in a fixed order, with IdItem as decimal text; the
    /// names must match those ParseSingleDevice reads.
    /// </summary>
    private static XmlNode CreateSingleDeviceNode(XmlDocument doc, PlantDevice plantDevice)
    {
      XmlNode deviceXmlNode = doc.CreateElement(deviceTag);
      XmlNode node = doc.CreateElement("guid");
      node.InnerText = plantDevice.Guid.ToString();
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement("id");
      node.InnerText = plantDevice.DeviceId;
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement(_plantDeviceIdItemTag);
      node.InnerText = plantDevice.IdItem.ToString();
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement("code");
      node.InnerText = plantDevice.Code;
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement("deviceType");
      node.InnerText = plantDevice.DeviceType;
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement("projectName");
      node.InnerText = plantDevice.ProjectName;
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement("macAddress");
      node.InnerText = plantDevice.MacAddress;
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement("passwordOpen");
      node.InnerText = plantDevice.PasswordOpen;
      deviceXmlNode.AppendChild(node);
      node = doc.CreateElement("servicePack");
      node.InnerText = plantDevice.ServicePack;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PEEnabledTag");
      node.InnerText = plantDevice.PEEnabled;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PEBaseAddressTag");
      node.InnerText = plantDevice.PEBaseAddress;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PELowAddressTag");
      node.InnerText = plantDevice.PELowAddress;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PEHighAddressTag");
      node.InnerText = plantDevice.PEHighAddress;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PIEnabledTag");
      node.InnerText = plantDevice.PIEnabled;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PIBaseAddressTag");
      node.InnerText = plantDevice.PIBaseAddress;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PILowAddressTag");
      node.InnerText = plantDevice.PILowAddress;
      deviceXmlNode.AppendChild(node);

      node = doc.CreateElement("PIHighAddressTag");
      node.InnerText = plantDevice.PIHighAddress;
      deviceXmlNode.AppendChild(node);

      return deviceXmlNode;
    }

    /// <summary>
    /// Recreates the list if Dispose has nulled it, otherwise empties it in place.
    /// </summary>
    private void SafeClearDevices()
    {
      if (_devices == null)
      {
        _devices = new List<PlantDevice>();
        return;
      }
      _devices.Clear();
    }

    private List<PlantDevice> _devices;
    private readonly string _plantXmlFullPath;
  }
}
