/*
 * Gives one shared entry point to the catalogue reads. GetInstance builds the instance lazily.
 * SetConnection replaces the EntitySpaces default connection. ReleaseInstance drops both, so the
 * next GetInstance builds a fresh object with fresh adapters. Most instance methods forward to the
 * three adapter interfaces held in fields. Others, and every static method, call static classes of
 * the metadata adapter directly. GetBrandById and GetUnicodeSetByPackageId add a small lookup on
 * top of those calls.
 */
using System.Collections.Generic;
using CalraVia.Data.DeviceIntManager;
using CalraVia.Data.MetadataAdapter;
using CyneVex;
using EntitySpaces.Interfaces;

namespace CalraVia.Data.DMController
{
    /// <summary>
    /// Single access to the catalogue database (singleton): sets the EntitySpaces connection from a DBConfig
    /// and reads the catalogue and the localisation data through the metadata adapters.
    /// </summary>
    public class DataMangerCtrl
    {
        /// <summary>The kind of database that the connection names.</summary>
        public enum SqlType { All, MSAccess }

        /// <summary>
        /// Null until the first GetInstance, and null again after ReleaseInstance.
        /// </summary>
        private static DataMangerCtrl _instance;

        /// <summary>
        /// These adapters are created together with the instance, so they live and are replaced
        /// with it.
        /// </summary>
        private readonly IDevice _device = new Device();
        private readonly IDeviceParameters _deviceParameters = new DeviceParameters();
        private readonly ISoftwareInformation _softwareInformation = new SoftwareInformation();

        private DataMangerCtrl() { }

        public static DataMangerCtrl GetInstance()
        {
            // The first call creates the instance, and later calls return the same object until
            // ReleaseInstance.
            return _instance ?? (_instance = new DataMangerCtrl());
        }

        public static void ReleaseInstance()
        {
            _instance = null;
            // The default connection is cleared together with the instance, so reads after a
            // release have no connection until SetConnection runs again.
            esConfigSettings.DefaultConnection = null;
        }

        /// <summary>Sets the connection that every read goes through; a missing argument throws a BTException.</summary>
        public void SetConnection(string connectionName, string connectionStr, string provider, string providerClass, SqlType sqlType, string providerMetaDataKey, string databaseVersion)
        {
            // The access type is always DynamicSQL. The element below copies its values from the
            // DBConfig rather than from the arguments, so whatever DBConfig keeps is what
            // EntitySpaces gets.
            DBConfig config = new DBConfig(connectionName, connectionStr, provider, providerClass, esSqlAccessType.DynamicSQL, providerMetaDataKey, databaseVersion);
            // A new element is assigned as a whole, so any earlier connection is replaced, not
            // merged.
            esConfigSettings.DefaultConnection = new esConnectionElement
            {
                Name = config.DbName,
                ConnectionString = config.ConnectionStr,
                Provider = config.Provider,
                ProviderClass = config.ProviderClass,
                SqlAccessType = config.SqlAccessType,
                ProviderMetadataKey = config.ProviderMetadataKey,
                DatabaseVersion = config.DatabaseVersion
            };
        }

        public List<CatalogueDeviceMC> GetAllDevices() { return _device.GetAllDevices(); }
        public CatalogueBTDevice RetrieveDeviceCatalogueDetail(int idDevice) { return _device.RetrieveDeviceCatalogueDetail(idDevice); }
        public List<CatalogueDeviceMC> GetDependenciesByCode(int masterId) { return _device.GetDependenciesByCode(masterId); }
        public CatalogueDeviceMC GetDeviceInfoByCode(int deviceId) { return _device.GetDeviceInfoByCode(deviceId); }
        /// <summary>
        /// The string overload looks the device up by its code through LoadCatalogueDetailByCode,
        /// while the int overload goes by device id.
        /// </summary>
        public CatalogueDeviceMC GetDeviceInfoByCode(string code) { return _device.LoadCatalogueDetailByCode(code); }
        public CatalogueDeviceMC GetMasterDeviceInfoByCode(int childId) { return _device.GetMasterDeviceInfoByCode(childId); }
        public CatalogueDeviceMC GetDeviceByIdItem(int idItem) { return _device.GetDeviceByIdItem(idItem); }
        public List<CatalogueDeviceMC> GetDevicesByIdItem(int idItem) { return _device.GetDevicesByIdItem(idItem); }
        public List<CatalogueBTBrand> ListBrandCatalogue() { return _device.ListBrandCatalogue(); }

        /// <summary>The brand with this id, null when the catalogue lacks it.</summary>
        public CatalogueBTBrand GetBrandById(int idBrand) { return ListBrandCatalogue().Find(b => b.ID_Brand == idBrand); }

        public ItemMC GetDeviceItem(int deviceId) { return _deviceParameters.GetDeviceItem(deviceId); }
        public List<Parameters> GetItemParameters(int itemId) { return _deviceParameters.GetItemParameters(itemId); }
        /// <summary>
        /// This call, and the firmware and db-info calls below, use static methods, not the fields,
        /// so they do not depend on the adapters held by this instance.
        /// </summary>
        public Parameters GetParametersByDevice(int idItem, int fwV, int fwR, int brand, int line) { return DeviceParameters.GetParametersByDevice(idItem, fwV, fwR, brand, line); }
        public List<CatalogueBTFirmware> GetFirmwareByIdItem(int itemId) { return Firmware.GetFirmwareByIdItem(itemId); }
        public Dictionary<string, string> GetSWInit() { return _softwareInformation.GetSWInit(); }
        public Dictionary<string, int> GetDbInfo() { return DbInfo.GetDbInfo(); }

        /// <summary>
        /// These static reads need no instance, but they still use whatever default connection
        /// SetConnection put in place.
        /// </summary>
        public static List<CatalogueBTLanguage> LoadLanguagePropertiesByIdItemAndFirmware(int idItem, int fwV, int fwR) { return Language.LoadByIdItemAndFirmware(idItem, fwV, fwR); }
        public static List<CatalogueBTLanguage> LoadLanguageByIdPackage(int idPackage) { return Language.LoadByIdPackage(idPackage); }
        public static CatalogueBTLanguage GetLanguageByCode(string langCode) { return Language.LoadByCode(langCode); }
        public static CatalogueBTPackage LoadPackage(int idPackage) { return Package.LoadByIdPackage(idPackage); }
        public static List<CatalogueBTPackage> LoadPackage(int idItem, int v, int r) { return Package.LoadByIdItemAndVersion(idItem, v, r); }
        public static List<CatalogueBTPackage> GetPackagesByLanguage(int idItem, int v, int r, string languageCode) { return Package.LoadByIdItemVersionAndLangCode(idItem, v, r, languageCode); }
        public static List<CatalogueBTPackage> GetPackagesByGl(int idItem, int v, int r, int gl) { return Package.LoadByIdItemVersionAndGl(idItem, v, r, gl); }
        public static List<CatalogueBTFile> GetFilesByIdPackage(int idPackage) { return LocalizerFile.GetFilesByIdPackage(idPackage); }

        /// <summary>The unicode set of a package; null when the package or its set is missing.</summary>
        public static CatalogueBTUnicodeSet GetUnicodeSetByPackageId(int idPackage)
        {
            // The package is loaded first to learn its unicode set id. If no package is found,
            // null is returned without a second query.
            CatalogueBTPackage package = Package.LoadByIdPackage(idPackage);
            return package == null ? null : UnicodeSet.LoadById(package.IdUnicodeSet);
        }
    }
}
