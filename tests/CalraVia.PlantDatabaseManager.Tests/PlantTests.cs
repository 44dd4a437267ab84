/*
 * Tests the plant database manager against a small catalogue and a project template built for each
 * test. Start opens both through VCInit and creates the project Flat. LoadedWithDevices adds a
 * bus, a system and two devices, then saves and reloads the project, so later reads come from the
 * saved file. The tests cover bus, system and room editing, MHZ export and import in both their
 * blocking and event-reporting forms, and device and key object reads, updates, comparisons and
 * deletes. Each test opens its databases in a using block, so they are disposed when the test
 * ends.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading;
using CyneVex;
using Xunit;

namespace CalraVia.PlantDatabaseManager.Tests
{
    public class PlantTests
    {
        /// <summary>
        /// SQL rows behind every expectation below: two buses (the count 2 in the first test), one
        /// system of type AUTOM, one family named Actuators, and catalogue devices 100 (code F411,
        /// name Actuator) and 101 (code F412), both tied to system 1. There is also one collection
        /// described as Lights, whose key object carries the position configurator.
        /// </summary>
        private const string CatalogueRows =
            "INSERT INTO EN_BRAND VALUES (1,'Brand A');INSERT INTO EN_LINE VALUES (1,1,'Line A');INSERT INTO EN_ITEM VALUES (10,4);" +
            "INSERT INTO EN_SYSTEM VALUES (1,'Automation','Lights and shutters',0,1,'AUTOM','1');" +
            "INSERT INTO EN_OBJECT_DEVICE_FAMILY VALUES (1,'Actuators','Relay actuators',1);" +
            "INSERT INTO EN_DEVICE VALUES (100,'F411','Actuator','Two relay actuator',1,1,1,1,1,1,1,10,0,0,0),(101,'F412','Gateway','Bus gateway',1,1,1,1,2,1,1,10,0,0,1);" +
            "INSERT INTO AS_DEVICE_SYSTEM VALUES (100,1,1),(101,1,1);INSERT INTO AS_ITEM_CONFIG_MODE VALUES (10,1);" +
            "INSERT INTO EN_BUS_TYPE VALUES (1,'SCS');INSERT INTO EN_BUS VALUES (1,'Riser',1,2,'Level 2'),(2,'Local bus',1,3,'Level 3');" +
            "INSERT INTO AS_BUS_SYSTEM VALUES (2,1);" +
            "INSERT INTO RIF_MH_COLLECTION_OBJECTS VALUES (1,1,1,1,'A','1','Lights',0);" +
            // key object 5 of the item in collection "A 1" of the automation system with its position configurator; the item's AID configurator
            "INSERT INTO EN_KEY_OBJECT (KEY_OBJECT,ID_EN,ID_KEY_OBJECT,DESCR,ID_FAMILY,SLOTS,VISIBLE,ID_MOD_OBJ,KO_CPL_SLOT,IS_INTERFACE) VALUES (5,5,5,'Light',1,1,1,1,1,0);INSERT INTO AS_OBJECT_SYSTEM VALUES (5,1);INSERT INTO AS_OBJECT_ITEM VALUES (10,5,NULL,0,0,4,1,0,0);" +
            "INSERT INTO EN_COLLECTION_TYPE VALUES (1,'1');INSERT INTO EN_COLLECTION VALUES (1,1,1,'Lights','A','1');INSERT INTO AS_OBJECT_COLLECTION VALUES (5,1,1);INSERT INTO AS_GROUP_MAX_DEVICE VALUES (1,1,99);" +
            "INSERT INTO AS_ITEM_CONF VALUES (10,'AID',9,2,1,'AID','Position in the box',2,'TEXT','','','',0);" +
            "INSERT INTO AS_OBJECT_CONF VALUES (5,'POSITION',8,2,2,1,0,'POSITION','Position',2,'INT','0','0','99',0);";

        /// <summary>The library set on a catalogue and a project template, with a new project named Flat.</summary>
        private static DatabaseManager Start(Databases dbs)
        {
            // Each database path comes from dbs.Make, given a file name, a script name and the
            // extra rows to insert; the template only needs a room type and a floor type.
            string catalogue = dbs.Make("MHCatalogue.db", "MHCatalogue.sql", CatalogueRows);
            string template = dbs.Make("MHPrj.db", "MHPrj.sql", "INSERT INTO RT_ROOM_TYPE VALUES (1,'Kitchen');INSERT INTO RT_FLOOR_TYPE VALUES (0,'Ground floor');");
            DatabaseManager m = DatabaseManager.GetInstance(DatabaseManager.Databases.LIBRARY_DATABASE);
            string error = null;
            // Both folder arguments point at the test's own folder. The error is passed by ref and
            // doubles as the assertion message, so a failed init shows its reason.
            Assert.True(m.VCInit(catalogue, template, dbs.Folder, dbs.Folder, 0, ref error), error);
            // Every test starts from this project, which is why a reloaded installation is
            // expected to be named Flat.
            Assert.True(m.VCNewProject("Flat", "1", Guid.NewGuid(), out error), error);
            return m;
        }

        /// <summary>The project with a local bus, a lights system, an actuator and a gateway that the library adds, saved and loaded back.</summary>
        private static DatabaseManager LoadedWithDevices(Databases dbs, out int actuator, out int gateway)
        {
            DatabaseManager m = Start(dbs);
            string error;
            // The error from VCNewBus is overwritten by VCNewSystem, so only the system call's
            // error is kept; the system is placed on the bus just created.
            m.VCNewSystem(m.VCNewBus(1, 3, "Local", out error), 1, "Lights", out error);
            // 100 is the actuator's catalogue id; the returned value is the project id of the new
            // device, positive on success.
            actuator = m.VCNewDeviceByIdDevice(100, out error);
            Assert.True(actuator > 0, error);
            // 101 is the gateway's catalogue id; its result is not asserted here.
            gateway = m.VCNewDeviceByIdDevice(101, out error);
            string saved = Path.Combine(dbs.Folder, "saved.db");
            // Closing writes the project to saved.db, and loading it back makes the devices read
            // from the file rather than from the live project.
            Assert.True(m.VCCloseProject(saved, out error), error);
            Assert.True(m.VCLoadProject(saved, out error), error);
            return m;
        }

        [Fact]
        public void PlantProjectsStructureAndMhzExportAndImport()
        {
            using (var dbs = new Databases())
            {
                DatabaseManager m = Start(dbs);
                string error;

                // The catalogue rows define exactly two buses, one system and one family, and each
                // list is checked against them.
                Assert.Equal(2, m.VCListBusCatalogue(out error).Count);
                Assert.Equal("AUTOM", m.VCListSystemCatalogue(out error).Single().Type);
                Assert.Equal("Actuators", m.VCListFamilies(out error).Single().Name);
                int bus = m.VCNewBus(1, 3, "Local", out error);
                Assert.True(bus > 0, error);
                // The rename is checked by reading the bus back by its id.
                m.VCUpdateBus(bus, "Local 1", out error);
                Assert.Equal("Local 1", m.VCReadBusByIdRTBus(bus, out error).Desc);
                int system = m.VCNewSystem(bus, 1, "Lights", out error);
                Assert.True(system > 0, error);
                m.VCUpdateSystem(system, "Lights 1", out error);
                Assert.Equal("Lights 1", m.VCGetListSystem(bus, out error).Single().Desc);
                Assert.Equal("Lights 1", m.VCReadSystemByIdRTSystem(system, out error).Desc);
                // The collection's description comes from the catalogue collection row (Lights),
                // not from the system's renamed description.
                Assert.Equal("Lights", m.VCGetListCollection(system, out error).Single().Desc);

                int room = 0;
                // The room id is handed back through the ref argument, which starts at 0.
                m.VCNewRoom("Kitchen", 1, 0, out error, ref room);
                m.VCUpdateRoom(room, "Kitchen 2", 1, 0, out error);
                Assert.Equal("Kitchen 2", m.VCReadRoomByIdRTRoom(room, out error).Desc);

                string saved = Path.Combine(dbs.Folder, "saved.db");
                Assert.True(m.VCCloseProject(saved, out error), error);
                // Opening a second project before loading shows that loading replaces whatever
                // project is open: the installation name returns to Flat.
                Assert.True(m.VCNewProject("Other", "1", Guid.NewGuid(), out error), error);
                Assert.True(m.VCLoadProject(saved, out error), error);
                Assert.Equal("Flat", m.VCBTInstallation.Name);
                Assert.Equal("Kitchen 2", m.VCGetListRoom(out error).Single().Desc);

                string mhz = Path.Combine(dbs.Folder, "plant.mhz");
                Assert.True(m.VCExportMhz(mhz, out error), error);
                Assert.True(File.Exists(mhz));
                var results = new List<string>();
                var returned = new ManualResetEvent(false);
                // Each async result is recorded as the action, the success flag and any parameters
                // joined by spaces, and it releases the waiting test.
                m.ConnectorInterfaceAsyncResultReturned += (action, ok, warning, message, parameters) => { results.Add(string.Join(" ", new object[] { action, ok }.Concat(parameters))); returned.Set(); };
                m.VCExportMhzAsynch(Path.Combine(dbs.Folder, "plant2.mhz"));
                // Waits up to a minute for the export result before going on.
                Assert.True(returned.WaitOne(60000));
                // The event is reset so that the next wait blocks until the import result arrives.
                returned.Reset();
                Guid imported;
                // Import hands back a new project Guid. The next line shows it becomes the
                // installation's ID_Project, while the name and the bus description are kept.
                Assert.True(m.VCImportMhz(mhz, out imported, out error), error);
                Assert.Equal(new[] { "Flat", imported.ToString(), "Local 1" }, new[] { m.VCBTInstallation.Name, m.VCBTInstallation.ID_Project, m.VCGetListBus(out error).Single().Desc });
                m.VCImportMhzAsynch(mhz);
                Assert.True(returned.WaitOne(60000));
                // The expected strings use each action's numeric value. The export result carries
                // no parameters, while the import result carries the project id, so both calls
                // succeeded in order.
                Assert.Equal(new[] { (int)Magrathea.DataManager.ConnectorInterface.enAsyncResultAction.ExportMHZ + " True", (int)Magrathea.DataManager.ConnectorInterface.enAsyncResultAction.ImportMHZ + " True " + m.VCBTInstallation.ID_Project }, results);

                // The room, system and bus are deleted in turn, after which the room and bus lists
                // are empty.
                m.VCDeleteRoom(room, out error);
                m.VCDeleteSystem(system, out error);
                m.VCDeleteBus(bus, out error);
                Assert.Empty(m.VCGetListRoom(out error));
                Assert.Empty(m.VCGetListBus(out error));
            }
        }

        [Fact]
        public void ADeviceOfALoadedProjectIsReadAndDeleted()
        {
            using (var dbs = new Databases())
            {
                DatabaseManager m = Start(dbs);
                string error;
                string saved = Path.Combine(dbs.Folder, "saved.db");
                // The project is closed first so that a device row can be written straight into
                // the saved file.
                Assert.True(m.VCCloseProject(saved, out error), error);
                using (var connection = new SQLiteConnection("data source=" + saved))
                {
                    connection.Open();
                    // Inserts device 7 as catalogue device 100 with zero bus, system, room and box
                    // ids, which is a device the manager never created itself.
                    new SQLiteCommand("INSERT INTO RT_DEVICE (ID_RT_DEVICE,ID_DEVICE,ID_BUS,ID_SYSTEM,ID_ROOM,ID_BOX) VALUES (7,100,0,0,0,0);", connection).ExecuteNonQuery();
                }
                // Clears the SQLite connection pools, so no pooled connection to saved.db stays
                // open when the manager loads it.
                SQLiteConnection.ClearAllPools();
                Assert.True(m.VCLoadProject(saved, out error), error);

                // The name and code come from catalogue device 100, which shows the loaded row is
                // joined to the catalogue.
                Assert.Equal("Actuator", m.VCReadDeviceByIdRTDevice(7, out error).Name);
                Assert.Equal("F411", m.VCReadDeviceDetails(7, out error).Code);
                Assert.True(m.VCDeleteDeviceByIdRTDevice(7, out error), error);
                // Device 7 was the plant's only device, so deleting it leaves the flat plant
                // empty.
                Assert.Empty(m.VCBTFlatPlant);
                Assert.Null(m.VCReadDeviceByIdRTDevice(7, out error));
                // Reading a missing device gives null and reports enNodata through error.
                Assert.Equal("enNodata", error);
            }
        }

        [Fact]
        public void DevicesOfALoadedProjectAreAddedUpdatedListedAndCompared()
        {
            using (var dbs = new Databases())
            {
                int id, gw;
                string error;
                DatabaseManager m = LoadedWithDevices(dbs, out id, out gw);
                // An id missing from the catalogue gives -1 and enNodata instead of a device.
                Assert.Equal(-1, m.VCNewDeviceByIdDevice(999, out error));
                Assert.Equal("enNodata", error);

                var ended = new List<object>();
                // The sender of each end event is recorded. The final check shows it is the bool
                // passed to each update call: true, then false, then false.
                m.VCUpdateDeviceEnded += (sender, e) => ended.Add(sender);
                BTDevice device = m.VCReadDeviceDetails(id, out error);
                device.AID = "12";
                device.User_Desc = "Lamp";
                // This update sets AID 12 and the first description; the next one changes only the
                // description.
                Assert.True(m.VCUpdateDeviceWithContext(device, true, out error), error);
                device.User_Desc = "Hall lamp";
                Assert.True(m.VCUpdateDeviceWithoutContext(device, false, out error), error);
                BTDevice reported = m.VCReadDeviceDetails(id, out error);
                // Comparing a device with an identical copy of itself reports an empty error;
                // after AID changes from 12 to 13, the comparison reports enIDNoMatch.
                m.VCCompareProjects(DatabaseManager.Databases.VirtualConfiguration, reported, id, out error);
                Assert.Equal("", error);
                reported.AID = "13";
                m.VCCompareProjects(DatabaseManager.Databases.VirtualConfiguration, reported, id, out error);
                Assert.Equal("enIDNoMatch", error);
                Assert.True(m.VCUpdateDeviceByConfigMode(device, ConfigModeEnum.AdvConf, false, out error), error);
                device = m.VCReadDeviceDetails(id, out error);
                // After the three updates the device holds AID 12 from the first, Hall lamp from
                // the second and AdvConf from the third, so each update keeps the earlier changes.
                Assert.Equal(new object[] { "12", "Hall lamp", ConfigModeEnum.AdvConf }, new object[] { device.AID, device.User_Desc, device.ConfigMode });
                Assert.Equal(new object[] { true, false, false }, ended);

                BTDevice gateway = m.VCReadDeviceDetails(gw, out error);
                gateway.Password = "secret";
                m.VCSavePasswordForGateway(gateway, out error);
                Assert.Equal("secret", m.VCReadDeviceDetails(gw, out error).Password);

                // Project devices are listed in the order they were added: actuator, then gateway.
                Assert.Equal(new[] { id, gw }, m.VCGetProjectDevices(out error).Select(d => d.ID_RT_Device));
                // Both devices share the actuator's room, so the count is 2; room 99 has no
                // devices and reports enNodata.
                Assert.Equal(2, m.VCGetListDeviceForRoom(device.ID_RT_Room, out error).Count);
                Assert.Empty(m.VCGetListDeviceForRoom(99, out error));
                Assert.Equal("enNodata", error);
            }
        }

        [Fact]
        public void KeyObjectsOfALoadedProjectAreReadUpdatedAndListedByCollection()
        {
            using (var dbs = new Databases())
            {
                int id, gw;
                string error;
                DatabaseManager m = LoadedWithDevices(dbs, out id, out gw);
                // Takes the first key object that the catalogue gives the actuator.
                KeyObject keyObject = m.VCReadDeviceDetails(id, out error).GetKeyObjects()[0];
                // Enable is flipped so that the update is seen only if it is really stored.
                keyObject.Enable = !keyObject.Enable;
                m.VCUpdateKeyObject(keyObject, out error);
                Assert.Equal("", error);
                Assert.Equal(keyObject.Enable, m.VCReadKeyObjectDetails(keyObject.ID_RT_Object, out error).Enable);
                // An unknown key object id gives null and enNodata.
                Assert.Null(m.VCReadKeyObjectDetails(999, out error));
                Assert.Equal("enNodata", error);

                // The status is set to 2 through the connector interface and read back as 2
                // through VCReadKeyOStatus.
                m.ConnectorInterface.UpdateStatus(keyObject.ID_RT_Object, Error_History.Error_History_TypeEnum.KeyObject, 2, "Wrong mode", 1700000000);
                Assert.Equal(2, (int)m.VCReadKeyOStatus(keyObject, out error));
                var inCollection = m.VCGetListKeyObjectForCollection(keyObject.ID_RT_Collection, out error);
                Assert.True(error == "", error);
                // The collection's key object count must equal the sum of key objects over every
                // device in the plant.
                Assert.Equal(m.VCBTFlatPlant.Sum(d => d.GetKeyObjects().Count), inCollection.Count);
            }
        }
    }
}
