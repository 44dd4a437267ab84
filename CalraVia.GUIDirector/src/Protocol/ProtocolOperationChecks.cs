using System.Collections.Generic;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using Device = CalraVia.PlantDatabaseManager.Device;

namespace CalraVia.GUIDirector.Protocol
{
    /// <summary>
    /// Whether the protocol manager can reach the devices of an operation: a device reached over the network
    /// needs the MAC address that the protocol helper hands on; the others need nothing from the plant.
    /// </summary>
    internal static class ProtocolOperationChecks
    {
        internal const string MacAddressParameter = "MAC address";

        internal static bool CheckIfOperationIsAllowed(OperationType operationType, List<Device> devices, out string missingParameter)
        {
            missingParameter = null;
            foreach (Device device in devices)
            {
                DeviceAttributes attributes = AppAttributes.GetDeviceAttributesByIdItem(device.IdItem) ?? AppAttributes.FirstDeviceAttributes;
                if (attributes == null || attributes.ProtocolInformations == null)
                    continue;
                SupportedProtocol protocols = attributes.ProtocolInformations.SupportedProtocols;
                bool overNetwork = protocols == SupportedProtocol.Ethernet || protocols == SupportedProtocol.lanUPNP_USB;
                if (overNetwork && string.IsNullOrEmpty(device.MacAddress))
                {
                    missingParameter = MacAddressParameter;
                    return false;
                }
            }
            return true;
        }
    }
}
