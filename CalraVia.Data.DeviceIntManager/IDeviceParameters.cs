using System.Collections.Generic;
using CyneVex;

namespace CalraVia.Data.DeviceIntManager
{
    /// <summary>Reads the item of a device and its parameters.</summary>
    public interface IDeviceParameters
    {
        ItemMC GetDeviceItem(int Id_Device);
        List<Parameters> GetItemParameters(int Id_Item);
    }
}
