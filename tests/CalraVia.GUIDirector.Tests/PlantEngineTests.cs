/*
 * Runs plant operations through the singleton VC3CoreHelper in an application domain made for each
 * run, so every test starts from fresh static state. Run creates the domain, builds a
 * PlantEngineRun inside it and calls Operate there. Operate prepares the product and builds a
 * temporary plant in the library and configurator databases. It then subscribes to the helper's
 * events and executes the operations one by one, each waiting on an event that the notification
 * handler sets. Notifications become text lines, and the devices of the secondary plant are added
 * last for the tests to compare.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Threading;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using CyneVex;
using Newtonsoft.Json;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Runs KeyO plant operations through VC3CoreHelper against the engine stand-in, in an application domain of
    /// its own (the helper and the databases are singletons) after the start of the no-device-definition product,
    /// on a plant with a gateway at 127.0.0.1:20004 and an actuator. Gives what the helper notified, one line each.
    /// </summary>
    public class PlantEngineRun : MarshalByRefObject
    {
        /// <summary>
        /// The list that Operate builds in the other domain comes back across the boundary, and the
        /// domain is thrown away afterwards.
        /// </summary>
        public static List<string> Run(params string[] operations)
        {
            AppDomain domain = AppDomain.CreateDomain("plant", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                // PlantEngineRun derives from MarshalByRefObject, so CreateInstanceAndUnwrap gives
                // a proxy and Operate executes inside the new domain, not the caller's.
                return ((PlantEngineRun)domain.CreateInstanceAndUnwrap(typeof(PlantEngineRun).Assembly.FullName, typeof(PlantEngineRun).FullName)).Operate(operations);
            }
            finally
            {
                // Unloading in finally discards the domain's singletons even when an assertion
                // inside Operate throws, so the next run cannot see them.
                AppDomain.Unload(domain);
            }
        }

        public List<string> Operate(string[] operations)
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.NoDeviceDef.dll"));
            AppHelper.InitApplication();
            // A folder named with the GUID's "N" form (32 hex digits, no hyphens) keeps runs
            // apart; it is deleted at the end of Operate.
            string folder = Path.Combine(Path.GetTempPath(), "plant" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            ProductStart.InstallShippedData("NoDeviceDef");
            string catalogue = string.Format(AppAttributes.DBCataloguePath, AppFolderManager.AppDataFolder);
            string project = string.Format(AppAttributes.DBPrjPath, AppFolderManager.AppDataFolder);
            DatabaseManager db = DatabaseManager.GetInstance(DatabaseManager.Databases.LIBRARY_DATABASE);
            string error = null;
            // The library database is initialised and gets a project first; the configurator
            // database then opens the same catalogue and project paths and gets its own project,
            // "Scan", where scanned devices are listed at the end.
            db.VCInit(catalogue, project, folder, folder, 0, ref error);
            db.VCNewProject("Plant", "1", Guid.NewGuid(), out error);
            db.VCInit(DatabaseManager.Databases.CONFIGURATOR_DATABASE, catalogue, project, folder, folder, 0, ref error);
            db.ConnectorInterface2.NewProject("Scan", "1", Guid.NewGuid());
            // Each New call returns its id through ref, and each needs the id made before it: bus,
            // then system, then both devices.
            int bus = 0, system = 0, gateway = 0, actuator = 0;
            db.ConnectorInterface.NewBus(2, "Local", ref bus);
            db.ConnectorInterface.NewSystem(bus, 1, "Lights", ref system);
            db.ConnectorInterface.NewDevice(101, system, null, null, ref gateway);
            db.ConnectorInterface.NewDevice(100, system, "12", "Lamp", null, null, ref actuator);
            BTDevice device = null;
            // The actuator's details are read once; "edit" changes this object, and operations
            // given without an argument act on it.
            db.ConnectorInterface.ReadDeviceDetail(actuator, ref device);

            var lines = new List<string>();
            var ended = new AutoResetEvent(false);
            VC3CoreHelper helper = VC3CoreHelper.GetInstance();
            helper.EventNotified += (operation, severity, callback, end, action, noCallback, abortOrError, current, message) =>
            {
                // Only messages that begin with "{" are parsed as a string dictionary. For example
                // {"STATUS":"ok","DESC":"Session opened"} on a "connect" callback becomes the line
                // "connect: ok Session opened".
                var json = message.StartsWith("{") ? JsonConvert.DeserializeObject<Dictionary<string, string>>(message) : null;
                // Callback notifications are recorded only when they are plain text or JSON
                // carrying DESC; other JSON notifications are skipped.
                if (callback && (json == null || json.ContainsKey("DESC")))
                    lines.Add(operation + (end ? " end" : "") + (action ? " button" : "") + (abortOrError ? " abort" : "") + ": " + (json == null ? message : json["STATUS"] + " " + json["DESC"]));
                // The end of an operation, or a prompt for the local button, releases the loop
                // below to go on to the next operation.
                if (end || action)
                    ended.Set();
            };
            // Records the state and whether the reported id is the gateway's, as in "connected
            // True True".
            helper.ConnectionStateChanged += (connected, id) => lines.Add("connected " + connected + " " + (id == gateway.ToString()));
            // Progress is recorded as type and value, for example "MaxValue 1" or "Progress 1".
            helper.ProgressEventNotified += (type, value, text, showMax) => lines.Add(type + " " + value);
            foreach (string operation in operations)
            {
                // The first word names the operation; "connect" passes the address, the port and
                // the second word as its last argument.
                string[] words = operation.Split(' ');
                if (words[0] == "connect")
                    helper.Execute("connect", new List<string> { "", "", "127.0.0.1", "20004", words[1] }, null);
                else if (words[0] == "edit")
                {
                    // "edit" writes the first configuration value straight into the database
                    // without the helper, so no notification follows and the wait below is
                    // skipped.
                    device.GetBTConfs()[0].ConfValue = words[1];
                    db.ConnectorInterface.UpdateDevice(device);
                }
                else if (words[0] == "scan")
                    helper.Execute("scan", new List<string>(words).GetRange(1, words.Length - 1), null);
                else
                    helper.Execute(words[0], null, words.Length == 1 ? device : new BTDevice { ID_RT_Device = int.Parse(words[1]) });
                if (words[0] != "edit")
                    Assert.True(ended.WaitOne(5000), operation);
            }
            var scanned = new List<BTDevice>();
            db.ConnectorInterface2.ListDevice(ref scanned);
            // Lists the secondary plant as comma-joined "code AID" pairs; with no devices the line
            // is just "scanned ".
            lines.Add("scanned " + string.Join(",", scanned.ConvertAll(d => d.Code + " " + d.AID)));
            // The database instances and pooled SQLite connections are released before the folder
            // holding their files is deleted.
            DatabaseManager.ReleaseInstance();
            SQLiteConnection.ClearAllPools();
            Directory.Delete(folder, true);
            return lines;
        }
    }

    public class PlantEngineTests
    {
        [Fact]
        public void ConnectOpensASessionWithTheGatewayAtTheAddressAndDisconnectClosesIt()
        {
            List<string> lines = PlantEngineRun.Run("connect 999", "connect 12345", "disconnect");

            // The wrong password ends in an abort line, and only the second connect is followed by
            // the connection event for the gateway; the last line is empty because no scan ran.
            Assert.Equal(new[] { "connect abort: error Wrong password", "connect: ok Session opened", "connected True True", "disconnect: ok Session closed", "connected False False", "scanned " }, lines);
        }

        [Fact]
        public void ScanFindsTheGatewaysDevicesAndEntersThemInTheSecondaryPlant()
        {
            // The first scan runs before any connection, so it ends with "Plant not connected";
            // the same scan after connecting finds the device.
            List<string> lines = PlantEngineRun.Run("scan scanSystemAutomation scanWholePlant 2 3 4 5 6 7 8 9 10 11 12 0", "connect 12345", "scan scanSystemAutomation scanWholePlant 2 3 4 5 6 7 8 9 10 11 12 0");

            Assert.Superset(new HashSet<string> { "scan end: Plant not connected", "MaxValue 1", "Progress 1", "scan: ok F411" }, new HashSet<string>(lines));
            Assert.Equal("scanned F411 12", lines[lines.Count - 1]);
        }

        [Fact]
        public void DiagnosisComparesWhatTheDeviceHoldsWithThePlant()
        {
            List<string> lines = PlantEngineRun.Run("connect 12345", "diagnosis", "sendConfig", "diagnosis", "edit 5", "diagnosis");

            // Only the diagnosis lines are compared: before sending, after sending, and after
            // "edit" changed the value in the database.
            Assert.Equal(new[] { "diagnosis end: warning Device not configured", "diagnosis end: ok Configuration matches the plant", "diagnosis end: warning Configuration differs from the plant" }, lines.FindAll(l => l.StartsWith("diag")));
        }

        [Fact]
        public void SendConfigurationReachesThePlantsDevicesOnly()
        {
            List<string> lines = PlantEngineRun.Run("connect 12345", "sendConfig 99", "sendConfig");

            // Id 99 is not a device of the plant, so it aborts; the actuator itself is reached.
            Assert.Equal(new[] { "sendConfig end abort: error Device 99 does not answer", "sendConfig end: ok Configuration sent" }, lines.FindAll(l => l.StartsWith("send")));
        }

        [Fact]
        public void TestActuatorSwitchesTheActuatorOnAndOff()
        {
            List<string> lines = PlantEngineRun.Run("connect 12345", "testActuator", "testActuator");

            Assert.Equal(new[] { "testActuator end: ok Actuator on", "testActuator end: ok Actuator off" }, lines.FindAll(l => l.StartsWith("test")));
        }

        [Fact]
        public void AbortEndsTheOperationWaitingForTheLocalButton()
        {
            // GetRange(2, Count - 3) drops the two lines of the connect and the final "scanned"
            // line. The first abort has nothing running, and sendConfig is refused while the
            // button prompt waits, until abort ends that prompt.
            List<string> lines = PlantEngineRun.Run("connect 12345", "abort", "diagnosisByButton", "sendConfig", "abort", "sendConfig");

            Assert.Equal(new[] { "connect end: No operation to abort", "diagnosisByButton button: ok Press the local button of the device", "sendConfig end: DIAGNOSIS_BY_BUTTON is waiting for the local button",
                "sendConfig end abort: ok DIAGNOSIS_BY_BUTTON aborted", "sendConfig end: ok Configuration sent" }, lines.GetRange(2, lines.Count - 3));
        }
    }
}
