namespace CalraVia.Protocol.ProtocolManager.BMManager.Common
{
    /// <summary>The bootloader tools: each name is the provider of BootloadersManager.GetBootloaderTool.</summary>
    public enum BootLoaderId
    {
        HID,
        DFU
    }
}
