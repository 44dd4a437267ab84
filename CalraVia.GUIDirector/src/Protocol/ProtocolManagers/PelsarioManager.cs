/*
 * Builds the Pelsario device information from the device's protocol settings, naming the
 * bootloader tool, its guid and the USB ids of the first entry. It also turns the write of
 * multi-device information into a bootloader firmware update.
 */
using System.Collections.Generic;
using CalraVia.Core.FileManagement;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>The Pelsario devices: the device information names the bootloader that updates their firmware.</summary>
    internal class PelsarioManager : ProtocolManagerBase
    {
        internal PelsarioManager(DeviceAttributes deviceAttributes)
            : base(deviceAttributes)
        {
        }

        internal override EvolutedDevice CreateSingleDeviceInfo()
        {
            var device = new PELSARIOSingleDeviceInfo();
            var infos = DeviceAttributes.ProtocolInformations as PELSARIOProtocolInfos;
            if (infos != null)
            {
                // The enum's name, not its number, goes into the device information.
                device.BootloaderToolId = infos.BootloaderToolId.ToString();
                device.BootloaderDeviceGuid = infos.BootloaderGuid;
                if (infos.UsbVIdsPids != null && infos.UsbVIdsPids.Length > 0)
                {
                    // Only the first VID:PID entry is used: "1234:ABCD" gives VID 1234 and PID
                    // ABCD, and an entry without a colon leaves the PID null.
                    string[] vidPid = infos.UsbVIdsPids[0].Split(':');
                    device.BootloaderVid = vidPid[0];
                    device.BootloaderPid = vidPid.Length > 1 ? vidPid[1] : null;
                }
            }
            return device;
        }

        /// <summary>A firmware update runs through the device's bootloader.</summary>
        internal override List<ProtocolOperationInfo> CreateProtocolOperationInfos(OperationType operationType,
            List<BTFileInfo> files, List<ExtraFileRule> extraFileRules)
        {
            List<ProtocolOperationInfo> operations = base.CreateProtocolOperationInfos(operationType, files, extraFileRules);
            // The base turns WriteMultiDeviceInfo into a working-mode update; this replaces that
            // with FirmwareUpdateBM on the single operation the base returns.
            if (operationType == OperationType.WriteMultiDeviceInfo)
                operations[0].OpCode = OperationType.FirmwareUpdateBM;
            return operations;
        }
    }
}
