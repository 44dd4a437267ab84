namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// Communication channels a device can be reached through.
    /// </summary>
    public enum SupportedProtocol
    {
        UNDEFINED = -1,
        lanUPNP_USB = 0,
        Ethernet,
        USB,
        RS232,
        Modbus,
        COM_USB
    }
}
