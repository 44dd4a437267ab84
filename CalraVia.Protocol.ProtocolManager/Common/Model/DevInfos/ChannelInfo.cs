namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// Where and how a device is reached.
    /// </summary>
    public class ChannelInfo
    {
        public int ComPortNum { get; set; }
        public string ComPortName { get; set; }
        public int BaudRate { get; set; }
        public string IpAddress { get; set; }
        public string MacAddress { get; set; }
        public string OpenPassword { get; set; }
    }
}
