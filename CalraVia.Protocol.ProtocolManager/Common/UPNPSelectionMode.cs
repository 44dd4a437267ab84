namespace CalraVia.Protocol.ProtocolManager.Common
{
    /// <summary>
    /// How the wizard reaches devices: the user picks a channel for one device (EthernetCanSerial),
    /// or picks devices among those found on the network (UPNP, the multi-device mode).
    /// The host's names share these values.
    /// </summary>
    public enum UPNPSelectionMode
    {
        EthernetCanSerial = 0,
        UPNP = 1,
        MULTIPLE = UPNP,
        NoUPNPSelectedInitially = EthernetCanSerial,
        UPNPSelectableByUser = UPNP
    }
}
