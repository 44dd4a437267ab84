namespace CalraVia.VC3Util.Command.Operation
{
    public enum GeneralEnum
    {
        OpenSession,
        CloseSession,
        GetUpnpDevices,
        AbortSession,
        TestChannel
    }
}
