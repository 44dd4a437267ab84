/*
 * Builds a SQLite catalogue from the shipped Catalogue.sql schema plus each test's INSERT rows,
 * connects the DatabaseManager singleton to it and checks the lookups. The rows cover devices,
 * their catalogue data, localisation packages and settings, or broken data and settings. Each test
 * wraps its work in a Databases instance, which releases the singleton and deletes the folder when
 * disposed, so the next test connects afresh.
 */
using System.Linq;
using Xunit;

namespace CalraVia.PlantDatabaseManager.Tests
{
    public class CatalogueTests
    {
        /// <summary>
        /// Device 101 (F411D) has 100 in its last column where F411 has NULL, and the father and
        /// dependency lookups below depend on that link. The three en_parameters rows differ only
        /// in their fourth and last columns, which gives the groups of 2 and 1.
        /// </summary>
        private const string Rows =
            "INSERT INTO en_brand VALUES (1,'Brand A',3);" +
            "INSERT INTO en_line VALUES (2,1,'Line A','Line A white',0);" +
            "INSERT INTO en_item VALUES (10,'Relay item',4,0,'Brand A','Line A',1);" +
            "INSERT INTO en_system VALUES (1,'Automation','Lights','AUTOM',1),(2,'Audio','Sound','SOUND',8);" +
            "INSERT INTO en_object_device_family VALUES (1,'Actuators','Relays',1);" +
            "INSERT INTO en_device VALUES (100,'F411','Actuator','Two relays',1,0,'ALL',3,1,1,1,2,10,NULL)," +
            "(101,'F411D','Extension','Relay extension',1,1,'EDC',4,1,1,1,2,10,100);" +
            "INSERT INTO as_device_system VALUES (100,1,5),(100,2,6),(101,1,7);" +
            "INSERT INTO as_item_config_mode VALUES (10,1);" +
            "INSERT INTO en_key_object VALUES (5,'Light',2);INSERT INTO as_object_item VALUES (10,5,1);" +
            "INSERT INTO as_item_conf VALUES (7,10,'MODE',4,'INT',0,9,'0',0,1);" +
            "INSERT INTO en_conf_range VALUES (7,'1','On',3),(7,'0','Off',NULL);INSERT INTO as_hidden_kconf VALUES (3,8);" +
            "INSERT INTO en_picture VALUES (4,'f411.png');INSERT INTO as_device_picture VALUES (100,4);" +
            "INSERT INTO en_parameters VALUES (1,10,1,0,1,2,'/a',1),(2,10,1,0,1,2,'/b',2),(3,10,1,1,1,2,'/c',1);" +
            "INSERT INTO en_firmware VALUES (20,10,1,0,5,1),(21,10,1,1,0,2);" +
            "INSERT INTO en_package VALUES (30,'GL1',1,0,0,1,40),(31,'GL1',1,2,0,1,40);INSERT INTO as_firmware_package VALUES (20,30),(20,31);" +
            "INSERT INTO en_language VALUES ('it','Italiano',30,31);" +
            "INSERT INTO as_language_package VALUES ('it',30,1,0),('en',31,2,0);" +
            "INSERT INTO en_unicode_set VALUES (40,'Latin');INSERT INTO en_unicode_range VALUES (50,'0020','007E');" +
            "INSERT INTO as_unicode_set_range VALUES (40,50);" +
            "INSERT INTO en_file VALUES (60,30,'it.loc',1,0,0,NULL);" +
            "INSERT INTO en_sw_init VALUES ('Theme','Dark');INSERT INTO db_info VALUES ('Version',7);";

        private static DatabaseManager Connect(Databases dbs, string rows)
        {
            // The Assert message is the error text from SetConnection, so a failed connection
            // reports why.
            string file = dbs.Make("Catalogue.db3", "Catalogue.sql", rows);
            DatabaseManager manager = DatabaseManager.GetInstance();
            string error = null;
            Assert.True(manager.SetConnection("Catalogue", "data source=" + file, "EntitySpaces.SQLiteProvider", "DataProvider", CalraVia.Data.DMController.DataMangerCtrl.SqlType.All, "esDefault", "1", out error), error);
            return manager;
        }

        [Fact]
        public void CatalogueLookupsReadTheDevicesAndTheirLocalisation()
        {
            using (var dbs = new Databases())
            {
                DatabaseManager m = Connect(dbs, Rows);
                string error;

                // Single() expects only F411, although two devices are in the rows; F411D is the
                // one that the dependency lookup below shows as Dependent.
                Device device = m.GetEveryDevice(out error).Single();
                Assert.Equal(new[] { "F411", "Brand A", "Lights", "Actuators", "Line A", "f411.png" },
                    new[] { device.Code, device.CatalogueDevice.Brand, device.CatalogueDevice.Function, device.CatalogueDevice.SubFunction,
                            device.CatalogueDevice.Aesthetics, device.CatalogueDevice.GetIconPaths().Single() });
                // Systems 1 and 2 come from the two as_device_system rows for device 100.
                Assert.Equal(new[] { 1, 2 }, device.CatalogueDevice.GetSystems().Select(s => s.IdSystem));
                var detail = device.CatalogueDetail;
                Assert.Equal(new[] { true, false }, detail.GetModObjs().Select(o => o.MainSystem));
                Assert.Equal("Line A white", detail.Line);
                Assert.Equal(new[] { 1, 2 }, new[] { detail.DefaultKeyobjects.Single().Slot, detail.DefaultKeyobjects.Single().SlotsSize });
                var values = detail.BTConfs.Single().BTConfValues;
                // Only the On range row carries 3, which as_hidden_kconf links to 8. The Off row
                // has NULL, so it gets an empty list and not null.
                Assert.Equal(new[] { "8" }, values[0].GetHiddenLinks());
                Assert.Empty(values[1].GetHiddenLinks());

                Assert.Equal("F411", m.GetDeviceInfoByDeviceId(100, out error).Code);
                Assert.Equal("101", m.GetDeviceInfoByCode("F411D", out error).CatalogueDevice.IDDevice);
                Device dependent = m.GetDependenciesByCode(100, out error).Single();
                Assert.Equal(new object[] { "F411D", true, CyneVex.VisibilityTypeEnum.EDC },
                    new object[] { dependent.Code, dependent.CatalogueDevice.Dependent, dependent.CatalogueDevice.VisibilityType });
                Assert.Equal("F411", m.GetFatherByCode(101, out error).Code);
                // Unlike GetEveryDevice, the lookup by item returns both devices, because both
                // rows name item 10.
                Assert.Equal(2, m.GetDevicesByIdItem(10, out error).Count());
                Assert.Equal("Brand A", m.GetBrandById(1, out error).Name);
                // An unknown id gives null, not an exception.
                Assert.Null(m.GetBrandById(9, out error));
                Assert.Single(m.GetBrandList(out error));

                Item item = m.GetItem(100, out error);
                Assert.Equal(new[] { 2, 1 }, item.Parameters.Select(p => p.ParameterList.Count));
                Assert.Equal(new[] { 0, 1 }, m.GetItemParameters(10, out error).Select(p => p.FwRelease));
                // Filtering on 10, 1, 0, 1, 2 keeps /a and /b. The /c row has 1 in the fourth
                // column where the other two have 0.
                Assert.Equal(new[] { "/a", "/b" }, m.GetParametersByDevice(10, 1, 0, 1, 2, out error).GetParameters().Select(p => p.Path));
                Assert.Equal(new[] { 1, 2 }, m.GetFirmwareByIdItem(10, out error).Select(f => f.LocalizationLevel));

                Assert.Equal(new[] { "it", "en" }, m.GetLanguagesForDevice(10, 1, 0).Select(l => l.Code));
                Assert.Equal("Italiano", m.GetLanguagesByPackage(30).Single().Name);
                Assert.Equal(31, m.GetLanguageByCode("it").DefPackageL2);
                Assert.Equal(2, m.LoadPackage(10, 1, 0).Count);
                Assert.Equal(31, m.GetPackagesByLanguage(10, 1, 0, "en").Single().IdPackage);
                Assert.Equal(31, m.GetLatestPackage(10, 1, 0, 1).IdPackage);
                Assert.Equal("007E", m.GetUnicodeSetByPackageId(30).UnicodeRanges.Single().Max);
                // LoadPackage with a single id gives one package, whose IdPackage then selects its
                // files; this overload differs from the three-argument one above, which gives a
                // collection.
                Assert.Equal("it.loc", m.GetFilesByIdPackage(m.LoadPackage(30).IdPackage).Single().FileName);
                Assert.Equal("Dark", m.GetSwInit(out error)["Theme"]);
                Assert.Equal(7, m.GetDbInfo(out error)["Version"]);
            }
        }

        [Fact]
        public void ADeviceThatTheCatalogueLacksGivesNullAndAMessage()
        {
            using (var dbs = new Databases())
            {
                DatabaseManager m = Connect(dbs, Rows);
                string error;
                // Missing codes and ids give null together with a non-empty error.
                // GetLanguageByCode has no error output and just gives null.
                Assert.Null(m.GetDeviceInfoByCode("NONE", out error));
                Assert.NotEmpty(error);
                Assert.Null(m.GetDeviceInfoByDeviceId(999, out error));
                Assert.NotEmpty(error);
                Assert.Null(m.GetLanguageByCode("xx"));
            }
        }

        [Fact]
        public void BadSettingsAndBadRowsAreReported()
        {
            using (var dbs = new Databases())
            {
                // Only one device row is inserted, with visible set to 2. GetEveryDevice then
                // gives null and an error naming the field and the device id.
                DatabaseManager m = Connect(dbs, "INSERT INTO en_device (id_device, code, visible, dependent) VALUES (1,'X',2,0);");
                string error;
                Assert.Null(m.GetEveryDevice(out error));
                Assert.Equal("field Visible for device 1 is not valid", error);
                // An empty connection string is refused with its own message, which replaces the
                // previous error text.
                Assert.False(m.SetConnection("Catalogue", "", "p", "c", CalraVia.Data.DMController.DataMangerCtrl.SqlType.All, "k", "1", out error));
                Assert.Equal("connectionStr is mandatory", error);
            }
        }
    }
}
