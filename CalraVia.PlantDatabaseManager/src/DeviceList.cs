using System.Collections.Generic;

namespace CalraVia.PlantDatabaseManager
{
    /// <summary>Devices of the catalogue.</summary>
    public class DeviceList : List<Device>
    {
    }
}
