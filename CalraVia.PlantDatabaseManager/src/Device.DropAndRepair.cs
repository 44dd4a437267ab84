using System;
using CalraVia.GUIMaster.Common;
using CyneVex;

namespace CalraVia.PlantDatabaseManager
{
    /// <summary>A device as the plant holds it: its own guid in the plant, and the software that configures it, if not this one.</summary>
    public partial class Device
    {
        /// <summary>A device dropped from the catalogue list: its code only, until RepairData adds its catalogue entry.</summary>
        public Device(DeviceInfo deviceInfo)
            : this(new CatalogueDeviceMC { Code = deviceInfo.DeviceType }, null)
        {
            ProjectName = deviceInfo.ProjectName;
            MacAddress = deviceInfo.MacAddress;
            IPAddress = deviceInfo.IPAddress;
            DragAndDropSender = deviceInfo.DragAndDropSender;
        }

        public Guid PlantGuid { get; set; }

        /// <summary>The catalogue code of the device.</summary>
        public string DeviceType
        {
            get { return Code; }
        }

        /// <summary>Name and version of the external software that configures the device; empty for a device that this program configures.</summary>
        public string ExternalConfigurationSw { get; set; }

        public bool IsManagedByExternalSw
        {
            get { return !string.IsNullOrEmpty(ExternalConfigurationSw); }
        }

        /// <summary>Takes the catalogue entry and detail of the device that the catalogue gave for its code (none if it gave none).</summary>
        public void RepairData(Device catalogueDevice)
        {
            if (catalogueDevice == null)
                return;
            CatalogueDevice = catalogueDevice.CatalogueDevice;
            CatalogueDetail = catalogueDevice.CatalogueDetail;
        }
    }
}
