namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// A device reached through Modbus, with the working session it opens.
    /// </summary>
    public class MODBUSSingleDeviceInfo : EvolutedDevice
    {
        public int WorkingSessionType { get; set; }
        public string WorkingSessionPassword { get; set; }
    }
}
