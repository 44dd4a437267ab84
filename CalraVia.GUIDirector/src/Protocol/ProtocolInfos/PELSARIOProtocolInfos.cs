using CalraVia.Protocol.ProtocolManager.BMManager.Common;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    /// <summary>The Pelsario protocol of a device: the bootloader that updates its firmware.</summary>
    internal class PELSARIOProtocolInfos : ProtocolInfos
    {
        internal BootLoaderId BootloaderToolId { get; set; }
        internal string BootloaderGuid { get; set; }
    }
}
