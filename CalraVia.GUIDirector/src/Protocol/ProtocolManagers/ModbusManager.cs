/*
 * Builds the Modbus device information from the device's protocol settings: the working session,
 * its password and the baud rate.
 */
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>The Modbus devices: the working session and its password, the baud rate of the link.</summary>
    internal class ModbusManager : ProtocolManagerBase
    {
        internal ModbusManager(DeviceAttributes deviceAttributes)
            : base(deviceAttributes)
        {
        }

        internal override EvolutedDevice CreateSingleDeviceInfo()
        {
            var device = new MODBUSSingleDeviceInfo();
            var infos = DeviceAttributes.ProtocolInformations as ModbusProtocolInfos;
            // When the settings are not Modbus ones, the device information keeps its defaults.
            if (infos != null)
            {
                device.WorkingSessionType = infos.WorkingSession;
                device.WorkingSessionPassword = infos.WorkingSessionPassword;
                int baudRate;
                // A baud rate that is not an integer, such as "19200bps" or null, leaves the
                // channel's baud rate unchanged, while "19200" sets 19200.
                if (int.TryParse(infos.Bauderate, out baudRate))
                    device.ChannelInfo.BaudRate = baudRate;
            }
            return device;
        }
    }
}
