using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>The Pelsario devices: the device information names the bootloader that updates them.</summary>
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
                device.BootloaderToolId = infos.BootloaderToolId.ToString();
                device.BootloaderDeviceGuid = infos.BootloaderGuid;
                if (infos.UsbVIdsPids != null && infos.UsbVIdsPids.Length > 0)
                {
                    string[] vidPid = infos.UsbVIdsPids[0].Split(':');
                    device.BootloaderVid = vidPid[0];
                    device.BootloaderPid = vidPid.Length > 1 ? vidPid[1] : null;
                }
            }
            return device;
        }
    }
}
