namespace CyneVex
{
    /// <summary>
    /// Values of BTDevice.DevCompareStatus that the GUI tests: a scanned device that is on the bus as in the
    /// project has the stored status 1 (as GeneralStatus.Ok).
    /// </summary>
    public static class CompareStatus
    {
        public const Error_History.Error_History_StatusEnum BusStatus = (Error_History.Error_History_StatusEnum)1;
    }
}
