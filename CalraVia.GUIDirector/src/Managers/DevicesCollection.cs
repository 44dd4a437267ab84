/*
 * Holds one shared map from guid to device for every caller that goes through GetInstance. Lookups
 * of an unknown guid give null, and SetProjectName changes the stored device only when its guid is
 * found.
 */
using System;
using System.Collections.Generic;
using Device = CalraVia.PlantDatabaseManager.Device;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>The devices of the open plant, by their guid.</summary>
    internal class DevicesCollection
    {
        private static readonly DevicesCollection _instance = new DevicesCollection();
        private readonly Dictionary<Guid, Device> _devices = new Dictionary<Guid, Device>();

        internal static DevicesCollection GetInstance()
        {
            return _instance;
        }

        internal void AddDevice(Device device)
        {
            // Assigning by index replaces a device of the same guid instead of throwing, so adding
            // a list twice leaves one entry per guid.
            _devices[device.Guid] = device;
        }

        internal void AddDevices(IEnumerable<Device> devices)
        {
            foreach (Device device in devices)
                AddDevice(device);
        }

        internal Device GetDeviceByGuid(Guid guid)
        {
            Device device;
            return _devices.TryGetValue(guid, out device) ? device : null;
        }

        internal void SetProjectName(Guid guid, string projectName)
        {
            Device device = GetDeviceByGuid(guid);
            if (device != null)
                device.ProjectName = projectName;
        }

        internal void ClearDevices()
        {
            _devices.Clear();
        }
    }
}
