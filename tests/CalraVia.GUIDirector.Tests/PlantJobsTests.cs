/*
 * Runs the project and plant jobs of the product in a new application domain for each job and
 * returns their results as strings under named keys. Start prepares the multi-device product,
 * makes a temporary folder and starts an AppController on PlantDataFlowHelper, then runs the
 * chosen job. The "database" job goes instead to Database, which uses the no-device-definition
 * product and its databases. StartController builds the main window objects without their
 * constructors and sets their fields by reflection before AppHelper.InitManagers. Answer fills in
 * file dialogs from a timer, so jobs that open them run unattended, and PlantPane records the
 * devices that it is asked to add.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using CalraVia.Core;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using calravia.GUIMaster;
using CyneVex;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Runs the project and plant jobs of the multi-device product after its start, in an application domain of its own
    /// (the program keeps its state in static classes), with AppController made by AppHelper.InitManagers as in the
    /// validation test. The file dialogs are answered with the file that the job names, as a user would.
    /// </summary>
    public class PlantJobsRun : MarshalByRefObject
    {
        /// <summary>
        /// Binding flags that reach public and private, instance and static members, used for every
        /// reflective lookup here.
        /// </summary>
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        /// <summary>
        /// Each job gets a domain named after it, and the domain is unloaded in finally even when
        /// the job throws, so no static state passes from one test to the next.
        /// </summary>
        public static Dictionary<string, string> Run(string job)
        {
            AppDomain domain = AppDomain.CreateDomain(job, null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                return ((PlantJobsRun)domain.CreateInstanceAndUnwrap(typeof(PlantJobsRun).Assembly.FullName, typeof(PlantJobsRun).FullName)).Start(job);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        /// <summary>
        /// The job's temporary folder. MakePrj and MakeOldProject write beneath it, so Start and
        /// Database set it before any of them are called.
        /// </summary>
        private string _folder;

        public Dictionary<string, string> Start(string job)
        {
            // Checked before any preparation, because Database prepares a different product of its
            // own.
            if (job == "database")
                return Database();
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.MultiDevice.dll"));
            AppHelper.InitApplication();
            ProductStart.InstallShippedData("MultiDevice");
            _folder = Path.Combine(Path.GetTempPath(), "jobs" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_folder);
            Localize.InitResManager();
            // The attributes of device "2001_2_1" are used only by the "project" job, to test
            // which project files belong to that device.
            DeviceAttributes attributes = AppAttributes.GetDeviceAttribute("2001_2_1");

            PlantDataFlowHelper flow = PlantDataFlowHelper.GetInstance();
            // The controller is built over this data flow helper, and NewPlant then opens an empty
            // plant for the job.
            AppController controller = StartController(flow);
            flow.NewPlant();

            var values = new Dictionary<string, string>();
            switch (job)
            {
                case "devices":
                    // Both devices share catalogue code 2001, but each has its own PlantGuid,
                    // which every later call uses as its key.
                    Device first = NewDevice(), second = NewDevice();
                    // Dropping a device without a project gives it the default project name, while
                    // importing takes the name from the project XML: "True Default" and "True
                    // Hall".
                    values["added"] = controller.AddDevice(first, null, AddDeviceMode.DragDrop, false) + " " + Name(flow, first.Guid);
                    values["imported"] = controller.AddDevice(second, MakePrj("2001", "Hall"), AddDeviceMode.Import, false) + " " + Name(flow, second.Guid);
                    controller.SetProjectName(first.Guid, "Kitchen", true);
                    values["renamed"] = Name(flow, first.Guid) + " " + flow.IsPlantModified();
                    // Pasting the second device adds a copy of it, so the names become
                    // "Kitchen,Hall,Hall"; removing the first then leaves two guids and two
                    // devices.
                    controller.PasteDevices(new List<Guid> { second.Guid });
                    values["copied"] = string.Join(",", flow.GetDevices().ConvertAll(d => Name(flow, d.Guid)));
                    controller.RemoveDevices(new List<Guid> { first.Guid }, true);
                    values["left"] = flow.GetGuids().Count + " " + flow.GetDevices().Count;
                    break;
                case "configure":
                    // DoConfigureDevice's environment and EndConfigureDevice's reset: the SDC pane itself is made by GUIMasterManager.CreateSdcModule,
                    // which first takes the old pane out of the window's WPF docking panes, which Mono cannot load
                    Device configured = NewDevice();
                    controller.AddDevice(configured, MakePrj("2001", "Hall"), AddDeviceMode.Import, false);
                    // SetEnvironment is private, so it is reached by reflection; it returns the
                    // device's attributes, whose folder and SDC file name are recorded with the
                    // project name, as in "PELSARIO_2001 sdc.xml Hall True".
                    var current = (DeviceAttributes)typeof(AppController).GetMethod("SetEnvironment", Any).Invoke(controller, new object[] { configured.Guid });
                    values["configured"] = Path.GetFileName(current.DeviceFolder) + " " + current.SdcXmlFileName + " " + Name(flow, flow.CurrentDeviceDataFlowHelper.GetGuid())
                        + " " + Directory.Exists(flow.CurrentDeviceDataFlowHelper.GetWorkingFolder);
                    // the device's screen over its project, from the SDC XML that the product ships: the tree beside the parameter editor, which exports its parameters as shown
                    CsvExportRun.MakeSdcPane(controller, current);
                    // ReplaceAll puts the whole project XML onto the pane, so the export below
                    // shows the project's values, such as the time zone 1 written by MakePrj.
                    typeof(AppController).GetMethod("SetProjectXmlOnSdc", Any).Invoke(controller, new object[] { CalraVia.Core.CommonEnums.SetProjectXmlAction.ReplaceAll });
                    string csv = Path.Combine(_folder, "parameters.csv");
                    // ExportCsv opens a save dialog, which Answer fills with the CSV path; each
                    // parameter comes out as a "section;label;value" line.
                    Answer(csv, controller.ExportCsv);
                    values["screen"] = File.ReadAllText(csv);
                    // ResetEnvironment is private too; afterwards no device's data flow is
                    // current, so "ended" is "True".
                    typeof(AppController).GetMethod("ResetEnvironment", Any).Invoke(controller, null);
                    values["ended"] = (flow.CurrentDeviceDataFlowHelper == null).ToString();
                    break;
                case "plant":
                    Device device = NewDevice();
                    controller.AddDevice(device, MakePrj("2001", "Hall"), AddDeviceMode.Import, false);
                    string plantFile = Path.Combine(_folder, "plant.mhz");
                    bool cancel, no;
                    // The first save asks for a file through its dialog; afterwards the plant is
                    // no longer modified, giving "True False".
                    values["saved"] = Answer(plantFile, () => flow.SavePlant("plant", null, false, false, out cancel, out no)) + " " + flow.IsPlantModified();
                    controller.SetProjectName(device.Guid, "Renamed", true);
                    // This save is not wrapped in Answer, so it opens no dialog. It writes the
                    // renamed project to the file chosen before, which "opened" later shows as
                    // "Renamed".
                    values["resaved"] = flow.SavePlant("plant", null, false, false, out cancel, out no).ToString();
                    flow.NewPlant();
                    values["new"] = flow.GetGuids().Count.ToString();
                    // After NewPlant emptied the plant, opening the file brings back its one
                    // device under the saved name.
                    values["opened"] = Answer(plantFile, () => flow.OpenPlant(null, null, out cancel)) + " " + string.Join(",", flow.GetGuids().ConvertAll(g => Name(flow, g)));
                    // Unpacking the plant file with a wrong password must throw, which Throws
                    // turns into "refused".
                    values["protected"] = Throws(() => BTUtil.UnzipAll(plantFile, "wrong", Path.Combine(_folder, "out")));
                    // a plant file that cannot be written is not reported saved
                    File.Delete(plantFile);
                    // A directory now stands at the plant file's path, so the save below cannot
                    // write it. Removing a device first leaves the plant modified, so the result
                    // is "False True".
                    Directory.CreateDirectory(plantFile);
                    flow.RemoveDevice(flow.GetGuids()[0]);
                    values["failed"] = flow.SavePlant("plant", null, false, false, out cancel, out no) + " " + flow.IsPlantModified();
                    break;
                case "project":
                    string prj = MakePrj("2001", "Hall"), saved = Path.Combine(_folder, "saved.prj");
                    Device single = NewDevice();
                    controller.AddDevice(single, prj, AddDeviceMode.Import, false);
                    // SaveProject and the IsCurrentProject checks below work on the current
                    // device, so it is set first.
                    flow.SetCurrentGuid(single.Guid);
                    // A project made for device type 2001 belongs to the device and one for 3001
                    // does not: "True False".
                    values["related"] = ProjectFileHelper.IsPrjFileRelatedToDevice(prj, attributes) + " "
                        + ProjectFileHelper.IsPrjFileRelatedToDevice(MakePrj("3001", "Other"), attributes);
                    // Importing a project file that does not exist adds no device and gives
                    // "False".
                    values["refused"] = controller.AddDevice(NewDevice(), Path.Combine(_folder, "missing.prj"), AddDeviceMode.Import, false).ToString();
                    flow.SetProjectName(single.Guid, "Saved");
                    // The project is renamed and then saved through the dialog to saved.prj.
                    // Afterwards it counts as saved and unmodified, "True False", and importing
                    // saved.prj gives the name "Saved".
                    Answer(saved, () => flow.SaveProject(null, single.Guid, false, true));
                    values["saved"] = flow.IsCurrentProjectSaved() + " " + flow.IsCurrentProjectModified();
                    Device reopened = NewDevice();
                    controller.AddDevice(reopened, saved, AddDeviceMode.Import, false);
                    values["reopened"] = Name(flow, reopened.Guid);
                    Device old = NewDevice();
                    // An old-format project of the same device type is converted. Its name and
                    // time zone come from conf.xml, and a logo.png is expected under folder "5" of
                    // the device's working folder: "True Old 1 True".
                    values["converted"] = controller.AddDevice(old, MakeOldProject("2001"), AddDeviceMode.Import, false) + " " + Name(flow, old.Guid) + " "
                        + flow.GetDeviceDataFlowHelper(old.Guid).GetProjectXml().SelectSingleNode("configurator/setup/clock/timezone").InnerText + " "
                        + File.Exists(Path.Combine(flow.GetDeviceDataFlowHelper(old.Guid).GetWorkingFolder, "5", "logo.png"));
                    // An old-format project of device type 2002 is refused for this device.
                    values["otherDevice"] = controller.AddDevice(NewDevice(), MakeOldProject("2002"), AddDeviceMode.Import, false).ToString();
                    break;
            }
            return values;
        }

        /// <summary>
        /// The no-device-definition product's plant, in the plant databases of its set-up that ModuleCreator.ConnectDB opens: two new
        /// plants in a row, saved and opened as a plant file, exported and imported as .mhz (asynchronous, with its result event), and the
        /// secondary plant reset.
        /// </summary>
        private Dictionary<string, string> Database()
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.NoDeviceDef.dll"));
            AppHelper.InitApplication();
            ProductStart.InstallShippedData("NoDeviceDef");
            _folder = Path.Combine(Path.GetTempPath(), "jobs" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_folder);
            // the databases as ModuleCreator.ConnectDB opens them (its result handler, which ends in the main window, is left out)
            string data = AppFolderManager.AppDataFolder, catalogue = string.Format(AppAttributes.DBCataloguePath, data), error = null;
            // The library database gets the first project and working paths and the configurator
            // database the second pair, both over the same catalogue.
            DatabaseManager db = DatabaseManager.GetInstance(DatabaseManager.Databases.LIBRARY_DATABASE);
            db.VCInit(catalogue, string.Format(AppAttributes.DBPrjPath, data), string.Format(AppAttributes.PathWorking, data), data, 0, ref error);
            db.VCInit(DatabaseManager.Databases.CONFIGURATOR_DATABASE, catalogue, string.Format(AppAttributes.DBPrj2Path, data), string.Format(AppAttributes.PathWorking2, data), data, 0, ref error);
            var results = new List<string>();
            var returned = new System.Threading.AutoResetEvent(false);
            // Every asynchronous result is recorded as "action ok" and signals the waiter; the
            // export and the import below each wait for their own signal.
            db.ConnectorInterfaceAsyncResultReturned += (action, ok, warning, message, parameters) => { results.Add(action + " " + ok); returned.Set(); };

            NoDeviceDefPlantDataFlowHelper flow = NoDeviceDefPlantDataFlowHelper.GetInstance();
            AppController controller = StartController(flow);
            flow.NewPlant();
            // Both the primary and the secondary plant are started empty before devices are put
            // into them.
            flow.NewPlantSecondary();
            int bus = 0, system = 0, device = 0;
            db.ConnectorInterface.NewBus(2, "Local", ref bus);
            db.ConnectorInterface.NewSystem(bus, 1, "Lights", ref system);
            // One device with AID 12 goes into the primary plant, through ConnectorInterface.
            db.ConnectorInterface.NewDevice(100, system, "12", "Lamp", null, null, ref device);
            db.ConnectorInterface2.NewBus(2, "Scanned", ref bus);
            db.ConnectorInterface2.NewSystem(bus, 1, "Lights", ref system);
            // A device with AID 13 goes into the secondary plant, through ConnectorInterface2; it
            // is what the scan import and the reset below work on.
            db.ConnectorInterface2.NewDevice(100, system, "13", "Scanned", null, null, ref device);
            string plantFile = Path.Combine(_folder, "plant.mhz"), exchange = Path.Combine(_folder, "exchange.mhz");
            bool cancel, no;
            var values = new Dictionary<string, string>();
            // The first save asks for the plant file through its dialog; a new WPF Control is
            // passed where the other jobs pass null.
            values["saved"] = Answer(plantFile, () => flow.SavePlant("plant", new System.Windows.Controls.Control(), false, false, out cancel, out no)) + " " + flow.IsPlantModified();
            // The export is answered through its dialog and then waits for its result event,
            // giving "True True".
            values["exported"] = Answer(exchange, () => flow.ExportMhzAsynch("plant", out cancel)) + " " + Wait(returned);
            flow.NewPlant();
            // After NewPlant the primary plant lists no devices, so "new" is empty.
            values["new"] = Devices(db.ConnectorInterface);
            values["opened"] = Answer(plantFile, () => flow.OpenPlant(null, null, out cancel)) + " " + Devices(db.ConnectorInterface);
            flow.NewPlant();
            // The import's result line joins every result so far, the export's and then the
            // import's.
            values["imported"] = Answer(exchange, () => flow.ImportMhzAsynch(out cancel)) + " " + Wait(returned) + " " + string.Join(",", results);
            // The secondary plant is listed before ResetSecondaryPlant, so both states can be
            // compared in "secondary".
            string scanned = Devices(db.ConnectorInterface2);
            // the SCS scanner's import event, as ModuleCreator gets it from the main window: the controller hands the scanned devices to the plant pane
            var scannedDevices = new List<BTDevice>();
            db.ConnectorInterface2.ListDevice(ref scannedDevices);
            // Reaches the component manager inside the controller's GUIMaster module by
            // reflection. A PlantPane is registered there under "plantManager3", with a control
            // model made through its non-public constructor, so the event handler finds a pane to
            // hand the devices to.
            object components = typeof(GUIMasterManager).GetField("_componentManager", Any).GetValue(typeof(AppController).GetField("_guiMasterModule", Any).GetValue(controller));
            components.GetType().GetMethod("Add", Any).Invoke(components, new[] { new PlantPane { GMCKey = "plantManager3" },
                Activator.CreateInstance(typeof(GUIMasterManager).Assembly.GetType("CalraVia.GUIMaster.Model.GUIMasterControlModel"), Any, null, new object[] { "plantManager3", null }, null) });
            object[] scan = { "scsScanner", "SCSScannerImportDevices", new Dictionary<string, object> { { "devices", scannedDevices } }, null };
            // The handler is invoked on a ModuleCreator made without running its constructor. Its
            // result and PlantPane.Added give "OK AddDevices F411 13".
            values["scanImported"] = typeof(ModuleCreator).GetMethod("_guiMasterModule_GMCEventRaised", Any).Invoke(FormatterServices.GetUninitializedObject(typeof(ModuleCreator)), scan)
                + " " + PlantPane.Added;
            // The reset empties the secondary plant, so "secondary" reads "F411 13|".
            controller.ResetSecondaryPlant();
            values["secondary"] = scanned + "|" + Devices(db.ConnectorInterface2);
            // Database instances and pooled SQLite connections are released before the domain is
            // unloaded.
            DatabaseManager.ReleaseInstance();
            System.Data.SQLite.SQLiteConnection.ClearAllPools();
            return values;
        }

        /// <summary>The test's own pane configuration, without panes (they are WPF), beside the product's shipped GUIMaster.xml.</summary>
        internal static string NoPanes()
        {
            // Every call writes the same fixed file in the temporary folder, holding an empty
            // component list.
            string noPanes = Path.Combine(Path.GetTempPath(), "noPanes.xml");
            File.WriteAllText(noPanes, "<guiMaster><components/></guiMaster>");
            return noPanes;
        }

        /// <summary>AppHelper.InitManagers' controller on the data flow, with the main window standing without its WPF controls (Mono has no WPF):
        /// the pane configuration without panes loaded, no status bar, no blinking pane.</summary>
        internal static AppController StartController(IPlantDataFlowHelper flow, ModuleCreator creator = null, CalraVia.SVM.SVM svm = null)
        {
            // The GUIMaster manager is given the no-panes configuration, so it loads no WPF panes.
            var guiMaster = new GUIMasterManager(new BTThemeParser(), AppParamsHelper.GetAppAttributes(), false, true, AppAttributes.ApplicationType,
                AppAttributes.VisualMode, null, AppFolderManager.AppDataFolder, NoPanes(), new Dictionary<string, object>(), false);
            Assembly module = typeof(GUIMasterManager).Assembly;
            // The form and its docking control are made without running their constructors. The
            // docking control's _panes and _blinkingEnabled get new instances of their own field
            // types, and the form points at it.
            var form = (WPFMainForm)FormatterServices.GetUninitializedObject(typeof(WPFMainForm));
            var docking = FormatterServices.GetUninitializedObject(typeof(WpfDockingControl));
            foreach (string field in new[] { "_panes", "_blinkingEnabled" })
            {
                FieldInfo info = typeof(WpfDockingControl).GetField(field, Any);
                info.SetValue(docking, Activator.CreateInstance(info.FieldType));
            }
            typeof(WPFMainForm).GetField("_wpfDockingControl", Any).SetValue(form, docking);
            // The module's own AppHelper, a different class from the one in
            // CalraVia.GUIDirector.Utilities, gets the form and a controller built from the form,
            // the status bar and the manager's component manager.
            Type helper = module.GetType("calravia.GUIMaster.Utilities.AppHelper");
            helper.GetProperty("AppMainForm", Any).SetValue(null, form);
            object statusBar = Activator.CreateInstance(module.GetType("calravia.GUIMaster.Managers.StatusBarManager"), Any, null, new object[] { form }, null);
            helper.GetProperty("Controller", Any).SetValue(null, module.GetType("calravia.GUIMaster.Managers.AppController").GetMethod("GetInstance", Any)
                .Invoke(null, new[] { form, statusBar, AppAttributes.VisualMode, null, typeof(GUIMasterManager).GetField("_componentManager", Any).GetValue(guiMaster) }));
            // Without a creator, a ModuleCreator made without its constructor is passed. The
            // controller that InitManagers sets up is returned.
            AppHelper.InitManagers(creator ?? (ModuleCreator)FormatterServices.GetUninitializedObject(typeof(ModuleCreator)), guiMaster, flow, svm);
            return AppHelper.Controller;
        }

        /// <summary>Waits for the result event, pumping the window messages as the program's UI thread does (the worker reports through them).</summary>
        private static bool Wait(System.Threading.WaitHandle returned)
        {
            // At most 200 rounds of 100 ms, about 20 seconds; window messages are pumped before
            // every wait, and false means no result came.
            for (int i = 0; i < 200; i++)
            {
                Application.DoEvents();
                if (returned.WaitOne(100))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Lists a database's devices as comma-joined "code AID" pairs; no devices gives an empty
        /// string.
        /// </summary>
        private static string Devices(CalraVia.Magrathea.DataManager.ConnectorInterface connector)
        {
            var devices = new List<BTDevice>();
            connector.ListDevice(ref devices);
            return string.Join(",", devices.ConvertAll(d => d.Code + " " + d.AID));
        }

        private static Device NewDevice()
        {
            // Every device uses catalogue item 2001 with a new PlantGuid, so several can stand in
            // one plant.
            return new Device(new CyneVex.CatalogueDeviceMC { Code = "2001", IdItem = 2001 }) { PlantGuid = Guid.NewGuid() };
        }

        private static string Name(PlantDataFlowHelper flow, Guid guid)
        {
            string name;
            flow.GetDeviceDataFlowHelper(guid).GetProjectName(out name);
            return name;
        }

        /// <summary>
        /// Any exception from the action counts as "refused"; finishing without one gives "opened".
        /// </summary>
        private static string Throws(Action action)
        {
            try
            {
                action();
                return "opened";
            }
            catch (Exception)
            {
                return "refused";
            }
        }

        /// <summary>A .prj as the program writes it: the project extra (dir 0, holding project.xml) packed in the project archive.</summary>
        private string MakePrj(string deviceType, string projectName)
        {
            // The project's contents go into folder "0" under source, and the packed extra into
            // the sibling folder ending in "x".
            string source = Path.Combine(_folder, Guid.NewGuid().ToString("N")), extras = source + "x";
            Directory.CreateDirectory(Path.Combine(source, "0"));
            Directory.CreateDirectory(extras);
            File.WriteAllText(Path.Combine(source, "0", "project.xml"),
                "<configurator><device>" + deviceType + "</device><setup><projectName>" + projectName + "</projectName><clock><timezone>1</timezone></clock></setup></configurator>");
            // The extra file is built from folder "0" with the extra password and named "0".
            ExtraFileManager.BuildExtraFile(Path.Combine(source, "0"), extras, AppAttributes.ExtraPassword, "0");
            string prj = source + ".prj";
            // The extras folder is then zipped with the project password into the .prj file beside
            // source.
            BTUtil.Zip(prj, AppAttributes.ProjectPassword, extras, "*.*");
            return prj;
        }

        /// <summary>A project of the device's old format (.cfg): conf.xml in an archive protected by the format's password.</summary>
        private string MakeOldProject(string deviceType)
        {
            string source = Path.Combine(_folder, Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(source);
            File.WriteAllText(Path.Combine(source, "conf.xml"), "<configurator><device>" + deviceType + "</device><name>Old</name><timezone>1</timezone></configurator>");
            // conf.xml is zipped from its folder into a .cfg beside it, under that archive
            // password.
            BTUtil.Zip(source + ".cfg", "old-project", source, "*.*");
            return source + ".cfg";
        }

        /// <summary>Answers the next file dialog with the file given, as the user picks it and presses the dialog's button.</summary>
        private static T Answer<T>(string fileName, Func<T> job)
        {
            // Mono's dialog opens in the folder it used last, or else on the desktop, and refuses the answer while that folder is missing
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.GetDirectoryName(fileName));
            // This WinForms timer ticks on this thread's message loop, so it fires while the job
            // below holds a modal dialog open.
            var timer = new Timer { Interval = 200 };
            timer.Tick += (sender, e) =>
            {
                // Looks among the open forms for the one whose private "owner" field holds a
                // FileDialog; other forms are skipped.
                foreach (Form open in Application.OpenForms)
                {
                    var dialog = open.GetType().GetField("owner", Any)?.GetValue(open) as FileDialog;
                    if (dialog == null)
                        continue;
                    // The timer stops before answering, so only one dialog gets this file name:
                    // typed into the name box and confirmed with the dialog's button.
                    timer.Stop();
                    ((ComboBox)typeof(FileDialog).GetField("fileNameComboBox", Any).GetValue(dialog)).Text = fileName;
                    ((Button)typeof(FileDialog).GetField("openSaveButton", Any).GetValue(dialog)).PerformClick();
                    return;
                }
            };
            timer.Start();
            try
            {
                return job();
            }
            finally
            {
                // The timer is disposed even when the job throws, so it cannot answer a later
                // dialog meant for another call.
                timer.Dispose();
            }
        }

        internal static bool Answer(string fileName, Action job)
        {
            // Lets a job that returns nothing be answered the same way; the result is true once
            // the job has finished.
            return Answer(fileName, () => { job(); return true; });
        }
    }

    /// <summary>The KeyO plant pane, as the main window holds it among its panes: records the devices that it is asked to add.</summary>
    public class PlantPane : CalraVia.GUIMasterComponent.GUIMasterComponent
    {
        /// <summary>
        /// Static, so the Database job can read what the pane recorded after invoking the event
        /// handler.
        /// </summary>
        public static string Added;

        public override CalraVia.GUIMasterComponent.IncomingCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            returnValue = null;
            // Keeps the method key and the devices as comma-joined "code AID" pairs, as in
            // "AddDevices F411 13", and reports the call as handled.
            Added = methodKey + " " + string.Join(",", ((List<BTDevice>)parameters["devices"]).ConvertAll(d => d.Code + " " + d.AID));
            return CalraVia.GUIMasterComponent.IncomingCallResult.OK;
        }

        /// <summary>
        /// The pane shows no control, in either WPF or Windows Forms.
        /// </summary>
        public override System.Windows.Controls.UserControl GetWpfControlGUI() { return null; }

        public override object GetWFormsControlGUI() { return null; }
    }

    public class PlantJobsTests
    {
        [Fact]
        public void DeviceIsConfiguredOnItsScreenOverItsProjectAndClosingEndsTheConfiguration()
        {
            Dictionary<string, string> values = PlantJobsRun.Run("configure");

            Assert.Equal("PELSARIO_2001 sdc.xml Hall True", values["configured"]);
            // Each parameter shown on the screen is one CSV line: section, label and value.
            Assert.Equal("Project;Project name;Hall\nClock;Time zone;1\n", values["screen"]);
            Assert.Equal("True", values["ended"]);
        }

        [Fact]
        public void NewProjectOfTheModbusProductIsItsDefaultProject()
        {
            Assert.Equal("Modbus Configurator <modbus /> False", ControllerRun.Run("MonoDevice", "newProject")["project"]);
        }

        [Fact]
        public void DatabasePlantIsSavedOpenedExportedAndImportedAndTheSecondaryPlantIsImportedAndReset()
        {
            Dictionary<string, string> values = PlantJobsRun.Run("database");

            Assert.Equal("True False", values["saved"]);
            Assert.Equal("True True", values["exported"]);
            Assert.Equal("", values["new"]);
            Assert.Equal("True F411 12", values["opened"]);
            // "exported" and "imported" each include the wait for their result event; the last
            // part lists both recorded results, the export's first.
            Assert.Equal("True True 2 True,1 True", values["imported"]);
            Assert.Equal("OK AddDevices F411 13", values["scanImported"]);
            Assert.Equal("F411 13|", values["secondary"]);
        }

        [Fact]
        public void DevicesAreAddedImportedRenamedCopiedAndRemoved()
        {
            Dictionary<string, string> values = PlantJobsRun.Run("devices");

            Assert.Equal("True Default", values["added"]);
            Assert.Equal("True Hall", values["imported"]);
            Assert.Equal("Kitchen True", values["renamed"]);
            // The pasted copy keeps the project name of the device it copies.
            Assert.Equal("Kitchen,Hall,Hall", values["copied"]);
            Assert.Equal("2 2", values["left"]);
        }

        [Fact]
        public void PlantIsSavedInAProtectedArchiveAndOpenedAgain()
        {
            Dictionary<string, string> values = PlantJobsRun.Run("plant");

            Assert.Equal("True False", values["saved"]);
            Assert.Equal("True", values["resaved"]);
            Assert.Equal("0", values["new"]);
            Assert.Equal("True Renamed", values["opened"]);
            Assert.Equal("refused", values["protected"]);
            // The save fails because a directory stands at the file's path, and the plant stays
            // modified.
            Assert.Equal("False True", values["failed"]);
        }

        [Fact]
        public void ProjectIsOpenedSavedAsAndConvertedFromTheOldFormatAndAProjectOfAnotherDeviceIsRefused()
        {
            Dictionary<string, string> values = PlantJobsRun.Run("project");

            Assert.Equal("True False", values["related"]);
            Assert.Equal("False", values["refused"]);
            Assert.Equal("True False", values["saved"]);
            Assert.Equal("Saved", values["reopened"]);
            Assert.Equal("True Old 1 True", values["converted"]);
            Assert.Equal("False", values["otherDevice"]);
        }
    }
}
