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
        private const string CatalogueRows =
            "INSERT INTO EN_BRAND VALUES (1,'Brand A');INSERT INTO EN_LINE VALUES (1,1,'Line A');INSERT INTO EN_ITEM VALUES (10,4);" +
            "INSERT INTO EN_SYSTEM VALUES (1,'Automation','Lights and shutters',0,1,'AUTOM','1');" +
            "INSERT INTO EN_OBJECT_DEVICE_FAMILY VALUES (1,'Actuators','Relay actuators',1);" +
            "INSERT INTO EN_DEVICE VALUES (100,'F411','Actuator','Two relay actuator',1,1,1,1,1,1,1,10,0,0,0);" +
            "INSERT INTO AS_DEVICE_SYSTEM VALUES (100,1,1);INSERT INTO AS_ITEM_CONFIG_MODE VALUES (10,1);" +
            "INSERT INTO EN_BUS_TYPE VALUES (1,'SCS');INSERT INTO EN_BUS VALUES (1,'Riser',1,2,'Level 2'),(2,'Local bus',1,3,'Level 3');" +
            "INSERT INTO AS_BUS_SYSTEM VALUES (2,1);" +
            "INSERT INTO RIF_MH_COLLECTION_OBJECTS VALUES (1,1,1,1,'A','1','Lights',0);";

        /// <summary>The library set on a catalogue and a project template, with a new project named Flat.</summary>
        private static DatabaseManager Start(Databases dbs)
        {
            string catalogue = dbs.Make("MHCatalogue.db", "MHCatalogue.sql", CatalogueRows);
            string template = dbs.Make("MHPrj.db", "MHPrj.sql", "INSERT INTO RT_ROOM_TYPE VALUES (1,'Kitchen');INSERT INTO RT_FLOOR_TYPE VALUES (0,'Ground floor');");
            DatabaseManager m = DatabaseManager.GetInstance(DatabaseManager.Databases.LIBRARY_DATABASE);
            string error = null;
            Assert.True(m.VCInit(catalogue, template, dbs.Folder, dbs.Folder, 0, ref error), error);
            Assert.True(m.VCNewProject("Flat", "1", Guid.NewGuid(), out error), error);
            return m;
        }

        [Fact]
        public void PlantProjectsStructureAndMhzExport()
        {
            using (var dbs = new Databases())
            {
                DatabaseManager m = Start(dbs);
                string error;

                Assert.Equal(2, m.VCListBusCatalogue(out error).Count);
                Assert.Equal("AUTOM", m.VCListSystemCatalogue(out error).Single().Type);
                Assert.Equal("Actuators", m.VCListFamilies(out error).Single().Name);
                int bus = m.VCNewBus(1, 3, "Local", out error);
                Assert.True(bus > 0, error);
                m.VCUpdateBus(bus, "Local 1", out error);
                Assert.Equal("Local 1", m.VCReadBusByIdRTBus(bus, out error).Desc);
                int system = m.VCNewSystem(bus, 1, "Lights", out error);
                Assert.True(system > 0, error);
                m.VCUpdateSystem(system, "Lights 1", out error);
                Assert.Equal("Lights 1", m.VCGetListSystem(bus, out error).Single().Desc);
                Assert.Equal("Lights 1", m.VCReadSystemByIdRTSystem(system, out error).Desc);
                Assert.Equal("Lights", m.VCGetListCollection(system, out error).Single().Desc);

                int room = 0;
                m.VCNewRoom("Kitchen", 1, 0, out error, ref room);
                m.VCUpdateRoom(room, "Kitchen 2", 1, 0, out error);
                Assert.Equal("Kitchen 2", m.VCReadRoomByIdRTRoom(room, out error).Desc);

                string saved = Path.Combine(dbs.Folder, "saved.db");
                Assert.True(m.VCCloseProject(saved, out error), error);
                Assert.True(m.VCNewProject("Other", "1", Guid.NewGuid(), out error), error);
                Assert.True(m.VCLoadProject(saved, out error), error);
                Assert.Equal("Flat", m.VCBTInstallation.Name);
                Assert.Equal("Kitchen 2", m.VCGetListRoom(out error).Single().Desc);

                string mhz = Path.Combine(dbs.Folder, "plant.mhz");
                Assert.True(m.VCExportMhz(mhz, out error), error);
                Assert.True(File.Exists(mhz));
                var results = new List<string>();
                var returned = new ManualResetEvent(false);
                m.ConnectorInterfaceAsyncResultReturned += (action, ok, warning, message, parameters) => { results.Add(action + " " + ok); returned.Set(); };
                m.VCExportMhzAsynch(Path.Combine(dbs.Folder, "plant2.mhz"));
                Assert.True(returned.WaitOne(10000));
                Assert.Equal(new[] { (int)Magrathea.DataManager.ConnectorInterface.enAsyncResultAction.ExportMHZ + " True" }, results);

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
                Assert.True(m.VCCloseProject(saved, out error), error);
                using (var connection = new SQLiteConnection("data source=" + saved))
                {
                    connection.Open();
                    new SQLiteCommand("INSERT INTO RT_DEVICE (ID_RT_DEVICE,ID_DEVICE,ID_BUS,ID_SYSTEM,ID_ROOM,ID_BOX) VALUES (7,100,0,0,0,0);", connection).ExecuteNonQuery();
                }
                SQLiteConnection.ClearAllPools();
                Assert.True(m.VCLoadProject(saved, out error), error);

                Assert.Equal("Actuator", m.VCReadDeviceByIdRTDevice(7, out error).Name);
                Assert.Equal("F411", m.VCReadDeviceDetails(7, out error).Code);
                Assert.True(m.VCDeleteDeviceByIdRTDevice(7, out error), error);
                Assert.Empty(m.VCBTFlatPlant);
                Assert.Null(m.VCReadDeviceByIdRTDevice(7, out error));
                Assert.Equal("enNodata", error);
            }
        }
    }
}
