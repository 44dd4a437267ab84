using CyneVex;

namespace CalraVia.PlantDatabaseManager
{
    /// <summary>A device of the catalogue: its list entry and its full catalogue detail.</summary>
    public partial class Device
    {
        public Device(CatalogueDeviceMC catalogueDevice, CatalogueBTDevice catalogueDetail)
        {
            CatalogueDevice = catalogueDevice;
            CatalogueDetail = catalogueDetail;
        }

        public CatalogueDeviceMC CatalogueDevice { get; private set; }
        public CatalogueBTDevice CatalogueDetail { get; private set; }
        public string Code { get { return CatalogueDevice.Code; } }
        public int IdItem { get { return CatalogueDevice.IdItem; } }
    }
}
