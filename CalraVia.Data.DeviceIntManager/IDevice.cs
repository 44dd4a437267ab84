/*
 * Declares the device and brand reads of the catalogue that DataMangerCtrl forwards to its Device
 * field. There is one method for each way of looking a device up: by id, code, item, master or
 * dependant.
 */
using System.Collections.Generic;
using CyneVex;

namespace CalraVia.Data.DeviceIntManager
{
    /// <summary>Reads the devices of the catalogue.</summary>
    public interface IDevice
    {
        List<CatalogueDeviceMC> GetAllDevices();
        /// <summary>
        /// DataMangerCtrl passes a master device id here, despite the parameter name.
        /// </summary>
        List<CatalogueDeviceMC> GetDependenciesByCode(int MasterCode);
        CatalogueDeviceMC GetDeviceInfoByCode(int deviceId);
        CatalogueDeviceMC LoadCatalogueDetailByCode(string code);
        /// <summary>
        /// DataMangerCtrl passes the dependent device's id here.
        /// </summary>
        CatalogueDeviceMC GetMasterDeviceInfoByCode(int DependentCode);
        CatalogueBTDevice RetrieveDeviceCatalogueDetail(int idDevice);
        List<CatalogueBTBrand> ListBrandCatalogue();
        CatalogueDeviceMC GetDeviceByIdItem(int idItem);
        List<CatalogueDeviceMC> GetDevicesByIdItem(int idItem);
    }
}
