namespace CalraVia.Core.Events
{
    /// <summary>
    /// Error codes that modules raise through their error events.
    /// </summary>
    public enum ErrorCode
    {
        ERRORINGUIMASTER = 1,
        NEEDEDSOFTWAREMODULE,
        LOADCOMPONENTFAILED,
        FAILEDCREATION
    }
}
