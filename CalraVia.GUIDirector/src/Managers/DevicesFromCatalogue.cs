/*
 * Keeps a lazily made shared list of catalogue devices, and ReleaseInstance drops it so that the
 * next GetInstance starts with an empty list. Adding keeps duplicates, so a lookup by IdItem
 * returns the first match, or null when none matches. The codes come back in the order the devices
 * were added.
 */
using System.Collections.Generic;
using Device = CalraVia.PlantDatabaseManager.Device;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>The devices of the catalogue that the application manages (those the device selector offers).</summary>
    internal class DevicesFromCatalogue
    {
        private static DevicesFromCatalogue _instance;
        private readonly List<Device> _devices = new List<Device>();

        internal static DevicesFromCatalogue GetInstance()
        {
            return _instance ?? (_instance = new DevicesFromCatalogue());
        }

        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        internal void AddDevices(IEnumerable<Device> devices)
        {
            _devices.AddRange(devices);
        }

        internal Device GetDeviceByIdItem(int idItem)
        {
            return _devices.Find(d => d.IdItem == idItem);
        }

        internal List<string> GetManagedDevicesCodes()
        {
            return _devices.ConvertAll(d => d.Code);
        }
    }
}
