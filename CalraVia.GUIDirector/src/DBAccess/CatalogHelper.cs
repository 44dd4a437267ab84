/*
 * Keeps a process-wide list of devices loaded from the plant database and lets callers look them
 * up by code. Init must run before GetManagedDeviceByCode, which walks ManagedDevices. Init hands
 * the requested codes to GetDevicesByCodes, which asks DatabaseManager for each one in turn, logs
 * the outcome and keeps only the devices it finds.
 */
using System.Collections.Generic;
using CalraVia.PlantDatabaseManager;
using CalraVia.GUIDirector.Utilities;

namespace CalraVia.GUIDirector.DBAccess
{
    internal static class CatalogHelper
    {
        internal static DeviceList ManagedDevices { get; private set; }

        /// <summary>
        /// Reads zero before Init has assigned ManagedDevices, so it never touches a null list.
        /// </summary>
        internal static int NumberOfManagedDevices
        {
            get
            {
                if (null != ManagedDevices)
                    return ManagedDevices.Count;
                return 0;
            }
        }

        internal static void Init(IEnumerable<string> deviceCodes)
        {
            // Replaces the whole list on each call, so devices from an earlier Init are dropped.
            ManagedDevices = GetDevicesByCodes(deviceCodes);
        }

        /// <summary>
        /// Init must have run first. On a miss, device is null and the result is false.
        /// </summary>
        internal static bool GetManagedDeviceByCode(string deviceCode, out Device device)
        {
            device = null;
            foreach (var d in ManagedDevices)
            {
                // Exact, case-sensitive match, and the first device with that code wins.
                if (d.Code.Equals(deviceCode))
                {
                    device = d;
                    return true;
                }
            }
            return false;
        }

        private static bool GetDeviceByCode(string deviceCode, out Device device)
        {
            string report;
            device = DatabaseManager.GetInstance().GetDeviceInfoByCode(deviceCode, out report);
            // A lookup counts only when a device came back and the report is null or empty. A
            // device returned together with a report is discarded.
            return device != null && string.IsNullOrEmpty(report);
        }

        private static DeviceList GetDevicesByCodes(IEnumerable<string> deviceCodes)
        {
            DeviceList deviceList = new DeviceList();
            Device bv;
            foreach (string s in deviceCodes)
            {
                LogHelper.Log(string.Format("Retrieving device({0}) from DB...", s));
                // Codes that are not found are logged and skipped, so the list can be shorter than
                // the input. A code given twice is fetched and added twice.
                if (GetDeviceByCode(s, out bv))
                {
                    deviceList.Add(bv);
                    LogHelper.Log(string.Format("Device({0}) retrieved!", s));
                }
                else
                    LogHelper.Log(string.Format("Device({0}) not found!", s));
            }
            return deviceList;
        }
    }
}
