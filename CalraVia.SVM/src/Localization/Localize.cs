/*
 * Keeps static, process-wide resource managers that resolve localized message keys for SVM, with
 * an optional per-device-type manager that takes priority over the caller's.
 * SetResourceManagerDictionary must run before AddResManager or the SetCurrentDeviceRM overloads
 * that take a device type, because those read the dictionary it creates. The selected device
 * manager stays in effect until it is replaced or ResetCurrentDeviceRM clears it, so it affects
 * every later GetString call.
 */
using System.Collections;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using System.Collections.Generic;
using CalraVia.SVM.Model;


namespace CalraVia.SVM.Localization
{
    internal class Localize
    {
        internal static TxtResourceManager CallerResourceManager { get; set; }
        internal static TxtResourceManager SvmResourceManager { get; set; }
        internal static Dictionary<DeviceTypeIdentifier, TxtResourceManager> DictDeviceTypeResourceManagers { get; set; }
        /// <summary>
        /// Null means no device-specific manager is selected, and GetString then uses
        /// CallerResourceManager in its place.
        /// </summary>
        private static TxtResourceManager _currentDeviceRm =null;
        

        internal static string GetString(string key)
        {
            // The first manager argument is the device one when set, otherwise the caller's; the
            // SVM manager is passed as the other source in every call.
            return BTUtil.GetStringFromMultipleDictionary(key, _currentDeviceRm ?? CallerResourceManager, SvmResourceManager);
        }

        internal static string GetString(string key, string arg0)
        {
            // The looked-up text is used as a composite format string, so a text containing {1}
            // with only one argument throws FormatException.
            return string.Format(Localize.GetString(key), arg0);
        }

        internal static string GetString(string key, string arg0, string arg1)
        {
            return string.Format(Localize.GetString(key), arg0, arg1);
        }

        internal static string GetString(string key, string arg0, string arg1, string arg2)
        {
            return string.Format(Localize.GetString(key), arg0, arg1, arg2);
        }

        internal static string GetString(string key, string arg0, string arg1, string arg2, string arg3)
        {
            return string.Format(Localize.GetString(key), arg0, arg1, arg2, arg3);
        }

        internal static void AddResManager(DeviceTypeIdentifier deviceTypeIdentifier, TxtResourceManager resourceManager)
        {

            // Replaces the manager for a type already present instead of throwing, so registering
            // a type twice keeps the last manager.
            if (DictDeviceTypeResourceManagers.ContainsKey(deviceTypeIdentifier))
                DictDeviceTypeResourceManagers[deviceTypeIdentifier] = resourceManager;
            else
                DictDeviceTypeResourceManagers.Add(deviceTypeIdentifier, resourceManager);
        }

        internal static void SetResourceManagerDictionary(Hashtable hashtable)
        {
            // Discards any previous dictionary, including managers added with AddResManager. Each
            // key and value is cast, so an entry of another type throws InvalidCastException.
            DictDeviceTypeResourceManagers = new Dictionary<DeviceTypeIdentifier, TxtResourceManager>();
            foreach (DictionaryEntry item in hashtable)
            {
                DeviceTypeIdentifier deviceType = (DeviceTypeIdentifier) item.Key;
                TxtResourceManager resourceManager = (TxtResourceManager) item.Value;
                DictDeviceTypeResourceManagers.Add(deviceType,resourceManager);
            }

        }

        internal static void SetCurrentDeviceRM(TxtResourceManager rm)
        {
            _currentDeviceRm = rm;
        }

        internal static void SetCurrentDeviceRM(DeviceTypeIdentifier deviceTypeIdentifier)
        {
            // The lookup relies on DeviceTypeIdentifier's Equals and GetHashCode, which compare by
            // the DeviceType string. An unknown type leaves the previously selected manager in
            // place rather than clearing it.
            if (DictDeviceTypeResourceManagers.ContainsKey(deviceTypeIdentifier))
                SetCurrentDeviceRM(DictDeviceTypeResourceManagers[deviceTypeIdentifier]);
        }

        internal static void SetCurrentDeviceRM(string deviceType)
        {
            SetCurrentDeviceRM(new DeviceTypeIdentifier(deviceType));
        }

        internal static void ResetCurrentDeviceRM()
        {
            _currentDeviceRm = null;
        }
    }
}
