namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// A device reached through the Pelsario protocol, flashed through a USB bootloader.
    /// </summary>
    public class PELSARIOSingleDeviceInfo : EvolutedDevice
    {
        public string BootloaderVid { get; set; }
        public string BootloaderPid { get; set; }
        public string BootloaderDeviceGuid { get; set; }
        public string BootloaderBaseAddress { get; set; }
    }
}
