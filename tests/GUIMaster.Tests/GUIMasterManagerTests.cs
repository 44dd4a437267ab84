/*
 * Builds a GUIMasterManager from a pane configuration written to a fresh temporary folder, then
 * joins it to an AppController and a WPFMainForm made without running its constructor, much as the
 * application does at start. Private members are reached by reflection through the small helpers
 * below, so the tests can click ribbon keys, read menu states and raise drag-and-drop queries.
 * RecordingPane, loaded from this assembly for each pane entry, records what the manager passes in
 * and calls. Each test gets its own instance and folder; RecordingPane's static lists are cleared
 * in the constructor because they outlive instances.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using calravia.GUIMaster;
using CalraVia.Core;
using CalraVia.GUI.ConnectionManager;
using CalraVia.GUI.MenuManager;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIMaster.Common;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using CyneVex;
using Telerik.Windows.Controls.DragDrop;
using Xunit;

namespace GUIMaster.Tests
{
    /// <summary>
    /// The main window's module as GUIMasterManager.Init joins it, less the WPF window, which Mono cannot create: the window
    /// object stands without its controls, holding the ribbon's menu manager and the connection widget, whose states
    /// the controller sets; panes come from a pane configuration that names this assembly.
    /// </summary>
    public class GUIMasterManagerTests : IDisposable
    {
        /// <summary>
        /// Reaches public and private members, both instance and static, so one flag set serves
        /// every reflective lookup below.
        /// </summary>
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;
        /// <summary>
        /// Private types such as AppController and AppHelper are looked up by full name in this
        /// assembly.
        /// </summary>
        static readonly Assembly Module = typeof(GUIMasterManager).Assembly;

        /// <summary>
        /// A new GUID per instance gives each test its own folder, which Dispose deletes with
        /// everything in it.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "guimaster-" + Guid.NewGuid());
        readonly BTThemeParser _theme = new BTThemeParser();
        readonly Dictionary<string, object> _constructorParams;
        readonly GUIMasterManager _manager;
        readonly object _controller;
        readonly WPFMainForm _form;
        readonly ConnectionManager _connection;
        /// <summary>
        /// Collects each text raised by CmpStatusChanged, in order, while the panes start.
        /// </summary>
        readonly List<string> _statuses = new List<string>();

        public GUIMasterManagerTests()
        {
            // The status texts asserted later are the English ones, so the UI culture is fixed
            // before anything is localized.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo("en");
            Directory.CreateDirectory(_dir);
            // Five pane entries: deviceSelector and plantManager point at this test assembly,
            // upnpSearcher at Missing.dll, and sdc and BackOffice are listed but never announced
            // as started.
            File.WriteAllText(Path.Combine(_dir, "GUIMaster.xml"),
                "<guiMaster><components>" + Pane("sdc", "SDC.dll") + Pane("BackOffice", "Missing.dll") + Pane("deviceSelector", "GUIMaster.Tests.dll")
                + Pane("upnpSearcher", "Missing.dll") + Pane("plantManager", "GUIMaster.Tests.dll") + "</components></guiMaster>");
            var appAttributes = new Hashtable
            {
                { "link", "http://localhost/" }, { "brand", "Brand" }, { "softwareFriendlyName", "Configurator" }, { "applicationVersion", "010203" },
                { "appLanguages", "en,it" }, { "menu", "main" }, { "connectionManager", "1" }, { "askUserWhenClosing", false }
            };
            // Each pane gets its constructor arguments from this map by key; deviceSelector
            // receives seven values, and plantManager three, its image folder being basePath
            // joined with "img".
            _constructorParams = new Dictionary<string, object>
            {
                { "language", "en" }, { "themeParser", _theme }, { "basePath", _dir }, { "DeviceSelectorCardSize", 2 },
                { "DeviceSelectorConfigurationFile", "ds.xml" }, { "DeviceSelectorImageFolder", "img" }, { "DeviceSelectorMostUsedFile", "mostUsed.xml" },
                { "resManager", null }, { "logPath", _dir }, { "logLevel", 0 }, { "UPNPSearcherConfigurationFile", "upnp.xml" }
            };
            // Reads GUIMaster.xml from _dir; a configuration name that cannot be read makes this
            // constructor throw BTException, as the Panes test checks.
            _manager = new GUIMasterManager(_theme, appAttributes, false, false, AppType.DeviceConfiguration, GuiMasterVisualMode.PP, null, _dir, "GUIMaster.xml", _constructorParams, false);
            _manager.CmpStatusChanged += status => _statuses.Add(status);
            Static("Utilities.GenericUtilities", "InitLocalization");

            // what AppHelper.InitManagers makes, with the window standing without its WPF controls
            _form = (WPFMainForm)FormatterServices.GetUninitializedObject(typeof(WPFMainForm));
            Set(_form, "_menuManager", BTMenuManager.GetInstance("en", new List<CultureInfo>(), new List<ViewItem>(), new List<GroupItem>()));
            _connection = (ConnectionManager)FormatterServices.GetUninitializedObject(typeof(ConnectionManager));
            Set(_form, "_connectionManager", _connection);
            // The manager's own component manager is handed to the controller, so both work on the
            // same set of panes.
            object componentManager = Get(_manager, "_componentManager");
            // ReleaseInstance runs before GetInstance, so the controller is requested again with
            // this test's form, status bar and component manager.
            Static("Managers.AppController", "ReleaseInstance");
            object statusBar = Activator.CreateInstance(Module.GetType("calravia.GUIMaster.Managers.StatusBarManager"), Any, null, new object[] { _form }, null);
            _controller = Static("Managers.AppController", "GetInstance", _form, statusBar, GuiMasterVisualMode.PP, null, componentManager);
            Type helper = Module.GetType("calravia.GUIMaster.Utilities.AppHelper");
            // These static properties are set because the form's handlers are invoked below as
            // static methods with no instance.
            helper.GetProperty("Controller", Any).SetValue(null, _controller);
            helper.GetProperty("AppMainForm", Any).SetValue(null, _form);

            RecordingPane.Created.Clear();
            RecordingPane.Calls.Clear();
            // Panes are created before event handlers are assigned to the manager and to the
            // components.
            Invoke(_manager, "InitAllComponents");
            Invoke(_manager, "AssignEventHandlers");
            Invoke(_manager, "AssignEventHandlersToGMCManager");
        }

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// One component element; the namespace always names RecordingPane, so every entry whose
        /// path loads gets that type, and the title is "pane." plus the key.
        /// </summary>
        static string Pane(string key, string path)
        {
            return string.Format("<component name=\"{0}\"><path>{1}</path><namespace>GUIMaster.Tests.RecordingPane</namespace>"
                + "<grafics><anchorage>Left</anchorage><size>200</size><title>pane.{0}</title></grafics></component>", key, path);
        }

        /// <summary>
        /// Invokes a static member of a type under calravia.GUIMaster, for example
        /// Static("Managers.AppController", "ReleaseInstance").
        /// </summary>
        static object Static(string type, string method, params object[] args)
        {
            return Module.GetType("calravia.GUIMaster." + type).GetMethod(method, Any).Invoke(null, args);
        }

        static object Invoke(object target, string method, params object[] args)
        {
            return target.GetType().GetMethod(method, Any).Invoke(target, args);
        }

        static object Get(object target, string field)
        {
            return target.GetType().GetField(field, Any).GetValue(target);
        }

        static void Set(object target, string field, object value)
        {
            target.GetType().GetField(field, Any).SetValue(target, value);
        }

        /// <summary>
        /// Acts as a ribbon click: the form's static button handler gets a null sender and the
        /// button key.
        /// </summary>
        static void Click(string buttonKey)
        {
            typeof(WPFMainForm).GetMethod("_menuManager_ButtonClicked", Any).Invoke(null, new object[] { null, buttonKey });
        }

        /// <summary>
        /// Reads the menu manager's private enabled map; a key that was never set throws
        /// KeyNotFoundException.
        /// </summary>
        bool Enabled(string key)
        {
            return ((Dictionary<string, bool>)Get(Get(_form, "_menuManager"), "_enabled"))[key];
        }

        /// <summary>
        /// Six clicks: three raise manager events, saveAsPrj passing True as its parameter, two
        /// reach the plantManager pane, and newScan adds to neither list.
        /// </summary>
        [Fact]
        public void RibbonCommands_RaiseTheirEventsOrCallThePlantPane()
        {
            var raised = new List<string>();
            _manager.NewProjectRequested += (sender, param) => raised.Add("newProject");
            _manager.SaveProjectRequested += (sender, param) => raised.Add("saveProject:" + param);
            _manager.UpdateFirmwareRequested += (sender, param) => raised.Add("updateFirmware");

            foreach (string key in new[] { "newPrj", "saveAsPrj", "fwUpdate", "deselectAll2", "removeSelected", "newScan" })
                Click(key);

            Assert.Equal(new[] { "newProject", "saveProject:True", "updateFirmware" }, raised);
            // Entries follow RecordingPane's key:method:name=value format, so deselectAll2 arrives
            // as SelectAll with select set to False.
            Assert.Equal(new[] { "plantManager:SelectAll:select=False", "plantManager:RemoveSelectedDevices" }, RecordingPane.Calls);
        }

        [Fact]
        public void Panes_AreCreatedFromTheConfigurationWithTheArgumentsOfTheirKey()
        {
            Assert.False(_manager.IsGMCNull("deviceSelector"));
            Assert.False(_manager.IsGMCNull("plantManager"));
            // The entry pointing at Missing.dll is still announced in the status list, yet its
            // pane stays null.
            Assert.True(_manager.IsGMCNull("upnpSearcher"));
            // Creation order follows the configuration, so index 0 is deviceSelector with its
            // seven arguments and index 1 is plantManager with three.
            Assert.Equal(new object[] { "en", _theme, 2, _dir, "ds.xml", "img", "mostUsed.xml" }, RecordingPane.Created[0]);
            Assert.Equal(new object[] { "en", _theme, Path.Combine(_dir, "img") }, RecordingPane.Created[1]);
            Assert.Equal(new[] { "Starting deviceSelector...", "Starting upnpSearcher...", "Starting plantManager..." }, _statuses);
            Assert.Throws<CalraVia.Core.Exceptions.BTException>(() => new GUIMasterManager(_theme, new Hashtable { { "askUserWhenClosing", false } }, false, false,
                AppType.DeviceConfiguration, GuiMasterVisualMode.PP, null, _dir, "missing.xml", _constructorParams, false));
        }

        /// <summary>
        /// Menu states depend both on the selection and on whether the gateway connection is up.
        /// </summary>
        [Fact]
        public void MenuItems_FollowTheSelectionAndTheGatewayConnection()
        {
            // A VirtConf device alone enables configure, but the items that send or scan wait for
            // the connection.
            var device = new BTDevice { ConfigMode = ConfigModeEnum.VirtConf, Device_Family = "2" };
            _manager.ChangePlantMenuItemStates(DeviceSelectionModes.MonoDevSel, new List<BTDevice> { device });
            Assert.True(Enabled("configure"));
            Assert.False(Enabled("sendConfig"));
            Assert.False(Enabled("scanAutomation"));

            // The connection object was made without its constructor, so its state is set through
            // the property by reflection.
            typeof(ConnectionManager).GetProperty("IsConnected").SetValue(_connection, true);
            _manager.ChangePlantMenuItemStates(DeviceSelectionModes.MonoDevSel, new List<BTDevice> { device });
            Assert.True(Enabled("sendConfig"));
            Assert.True(Enabled("test"));
            Assert.True(Enabled("scanAutomation"));

            // A partial selection holding a gateway turns off configure, diagnosis and test even
            // while connected.
            _manager.ChangePlantMenuItemStates(DeviceSelectionModes.PartialDevSel, new List<BTDevice> { new BTDevice { Is_Gateway = true } });
            Assert.False(Enabled("configure"));
            Assert.False(Enabled("diagnosis"));
            Assert.False(Enabled("test"));
        }

        /// <summary>
        /// Builds drag-drop event arguments without a constructor and sets their options through
        /// the base DragDropEventArgs property.
        /// </summary>
        static T DragDropArgs<T>(object payload, DragStatus status)
        {
            var args = FormatterServices.GetUninitializedObject(typeof(T));
            typeof(DragDropEventArgs).GetProperty("Options").SetValue(args, new DragDropOptions { Payload = payload, Status = status });
            return (T)args;
        }

        /// <summary>
        /// The form asks the director through CheckDevicesRequested with the dropped device types,
        /// and its answer becomes the drop query's result.
        /// </summary>
        [Fact]
        public void DroppedCatalogueDevices_AreCheckedByTheDirector()
        {
            List<string> asked = null;
            bool accept = false;
            // The handler keeps the codes it was given and returns whatever accept holds at that
            // moment.
            _manager.CheckDevicesRequested += codes => { asked = codes; return accept; };
            var devices = new List<DeviceInfo> { new DeviceInfo { DeviceType = "A1" }, new DeviceInfo { DeviceType = "B2" } };
            MethodInfo dropQuery = typeof(WPFMainForm).GetMethod("OnDropQuery", Any);

            var refused = DragDropArgs<DragDropQueryEventArgs>(devices, DragStatus.DropDestinationQuery);
            dropQuery.Invoke(null, new object[] { null, refused });
            Assert.Equal(new[] { "A1", "B2" }, asked);
            Assert.False(refused.QueryResult);

            accept = true;
            var accepted = DragDropArgs<DragDropQueryEventArgs>(devices, DragStatus.DropDestinationQuery);
            dropQuery.Invoke(null, new object[] { null, accepted });
            Assert.True(accepted.QueryResult);
        }

        /// <summary>
        /// Fills a one-row SQLite catalogue, registers it with DatabaseManager and drops the same
        /// type twice; each dropped device must come back named from the catalogue with its own
        /// plant GUID.
        /// </summary>
        [Fact]
        public void DroppedCatalogueDevices_AreLookedUpInTheCatalogueAndAddedWithTheirOwnPlantGuid()
        {
            string file = Path.Combine(_dir, "Catalogue.db3");
            using (var connection = new SQLiteConnection("data source=" + file))
            {
                connection.Open();
                // The schema comes from Schema/Catalogue.sql in the test output folder, followed
                // by one row in each table the lookup of F411 passes through.
                new SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", "Catalogue.sql"))
                    + "INSERT INTO en_brand VALUES (1,'Brand A',3);INSERT INTO en_line VALUES (2,1,'Line A','Line A white',0);"
                    + "INSERT INTO en_item VALUES (10,'Relay item',4,0,'Brand A','Line A',1);INSERT INTO en_object_device_family VALUES (1,'Actuators','Relays',1);"
                    + "INSERT INTO en_device VALUES (100,'F411','Actuator','Two relays',1,0,'ALL',3,1,1,1,2,10,NULL);", connection).ExecuteNonQuery();
            }
            string error;
            // The out error text is given as the assertion message, so a failed connection shows
            // why.
            Assert.True(DatabaseManager.GetInstance().SetConnection("Catalogue", "data source=" + file, "EntitySpaces.SQLiteProvider", "DataProvider",
                CalraVia.Data.DMController.DataMangerCtrl.SqlType.All, "esDefault", "1", out error), error);
            IList added = null;
            _manager.AddDevicesRequested += (sender, devices) => added = (IList)devices;
            var dropped = new List<DeviceInfo> { new DeviceInfo { DeviceType = "F411" }, new DeviceInfo { DeviceType = "F411" } };
            try
            {
                typeof(WPFMainForm).GetMethod("OnDropInfo", Any).Invoke(null, new object[] { null, DragDropArgs<DragDropEventArgs>(dropped, DragStatus.DropComplete) });
            }
            finally
            {
                // Released and cleared in finally, so no pooled connection keeps the database file
                // open when Dispose deletes the folder.
                DatabaseManager.ReleaseInstance();
                SQLiteConnection.ClearAllPools();
            }

            Assert.Equal(new[] { "Actuator", "Actuator" }, new[] { ((Device)added[0]).CatalogueDevice.Name, ((Device)added[1]).CatalogueDevice.Name });
            Assert.NotEqual(((Device)added[0]).PlantGuid, ((Device)added[1]).PlantGuid);
        }

        /// <summary>
        /// SetLanguage returns the director's answer from GUILanguageChanged, and only an accepted
        /// change reaches the user ini and the localizer.
        /// </summary>
        [Fact]
        public void ChosenLanguage_IsWrittenToTheUserIniUnlessTheDirectorRefuses()
        {
            IniFileManager.CreateIni(Path.Combine(_dir, "app.ini"));
            bool accept = true;
            _manager.GUILanguageChanged += (sender, code) => accept;

            Assert.True((bool)Invoke(_controller, "SetLanguage", "it"));
            Assert.Equal("it", IniFileManager.GetLanguage());
            // After the switch the localizer gives the Italian text for the same key that produced
            // the English status texts.
            Assert.Equal("Avvio di {0}...", Module.GetType("calravia.GUIMaster.Localization.Localizer").GetMethod("GetString", Any).Invoke(null, new object[] { "initingComponent" }));

            accept = false;
            Assert.False((bool)Invoke(_controller, "SetLanguage", "en"));
            // The refused change leaves the ini at "it".
            Assert.Equal("it", IniFileManager.GetLanguage());
        }
    }
}
