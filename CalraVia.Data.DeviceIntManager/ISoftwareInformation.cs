using System.Collections.Generic;

namespace CalraVia.Data.DeviceIntManager
{
    /// <summary>Reads the start-up settings of the software.</summary>
    public interface ISoftwareInformation
    {
        Dictionary<string, string> GetSWInit();
    }
}
