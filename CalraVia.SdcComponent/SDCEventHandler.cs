using System.Collections.Generic;

namespace CalraVia.SdcComponent
{
    /// <summary>
    /// An event that an SDC component raises to the container: its type, the id of the
    /// component that raises it and its parameters. The container's answer is returned.
    /// </summary>
    public delegate object SDCEventHandler(string eventType, int publisherId, Dictionary<string, object> parameters);
}
