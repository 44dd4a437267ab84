using System;
using CalraVia.GUIMaster.Common;

namespace CalraVia.PlantDatabaseManager
{
    /// <summary>The device as the plant holds it: its addresses, passwords and project, as the user gave them.</summary>
    public partial class Device
    {
        /// <summary>A device of the plant known by its guid alone.</summary>
        public Device(Guid plantGuid)
        {
            PlantGuid = plantGuid;
        }

        /// <summary>A new device of the plant of this catalogue device.</summary>
        public Device(CyneVex.CatalogueDeviceMC catalogueDevice)
            : this(catalogueDevice, null)
        {
        }

        /// <summary>The device's guid in the plant (its data flow, folder and project are found by it).</summary>
        public Guid Guid { get { return PlantGuid; } set { PlantGuid = value; } }
        /// <summary>The id of the catalogue device.</summary>
        public string Id { get { return CatalogueDevice == null ? null : CatalogueDevice.IDDevice; } }
        public string ProjectName { get; set; }
        public string Description { get; set; }
        public string MacAddress { get; set; }
        public string IPAddress { get; set; }
        public string PasswordOpen { get; set; }
        public string ServicePack { get; set; }
        public string PEEnabled { get; set; }
        public string PEBaseAddress { get; set; }
        public string PELowAddress { get; set; }
        public string PEHighAddress { get; set; }
        public string PIEnabled { get; set; }
        public string PIBaseAddress { get; set; }
        public string PILowAddress { get; set; }
        public string PIHighAddress { get; set; }
        public DragAndDropSender DragAndDropSender { get; set; }

        /// <summary>A copy of the device that is a new device of the plant: same data, new guid.</summary>
        public Device Clone()
        {
            var clone = (Device)MemberwiseClone();
            clone.PlantGuid = Guid.NewGuid();
            return clone;
        }
    }
}
