namespace CalraVia.VC3Util.Command.Operation
{
    public enum GeneralEnum
    {
        OpenSession,
        CloseSession,
        GetUpnpDevices,
        AbortSession,
        TestChannel,

        // names used by callers (the GUIDirector's plant engine commands)
        CONNECT = OpenSession,
        DISCONNECT = CloseSession,
        ABORT = AbortSession,
        TEST_CHANNEL = TestChannel
    }
}
