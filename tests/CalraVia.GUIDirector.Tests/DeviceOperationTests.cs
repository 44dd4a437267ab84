/*
 * Runs a list of device operations on one simulated Modbus device and turns each result into a
 * line. Run makes a fresh application domain, creates DeviceOperationRun there and calls Operate.
 * Operate starts the product, builds the controller without its constructor and wires the
 * plug-in's events to it, then applies the operations in order on the same device, helper and
 * controller. The modal forms that the operations open are driven by Dialog: a timer finds the
 * visible form and runs script steps on it, using Find and Click over the control tree. The
 * plug-in's event handler fills _enabledMenuItems and _writeRequests, which the upgrade and
 * declined operations read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using Calravia.ModBusLibrary;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using CalraVia.GUI.CommonComponents.ParamSelection;
using CalraVia.GUI.CommonComponents.Tests;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Reflection;
using CalraVia.ModbusTests;
using CalraVia.SpecificBehaviorManager;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;
using CalraVia.Protocol.ProtocolManager.GUI.UI;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Runs device operations of the Modbus product as AppController hands them to ProtocolHelperMultiConfigurator,
    /// against the simulated Modbus device, in an application domain of its own (the start and the helper are static).
    /// The wizard of the protocol manager is driven as a user would: USB link, then OK at the end of the transfer.
    /// Gives one line per operation.
    /// </summary>
    public class DeviceOperationRun : MarshalByRefObject
    {
        /// <summary>
        /// Each call gets a fresh domain, so the static state that Operate sets (application start,
        /// AppAttributes, the helper singleton, SimulatedDevice.Current) does not carry over from
        /// one call to the next. The finally block unloads the domain even when Operate throws.
        /// </summary>
        public static List<string> Run(params string[] operations)
        {
            // Reuses the current setup information, so the new domain has the same base directory
            // from which Operate loads the product DLL.
            AppDomain domain = AppDomain.CreateDomain("device", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                // Only a proxy comes back, because the class derives from MarshalByRefObject, so
                // Operate runs inside the new domain. The returned list of strings crosses back by
                // serialization.
                return ((DeviceOperationRun)domain.CreateInstanceAndUnwrap(typeof(DeviceOperationRun).Assembly.FullName, typeof(DeviceOperationRun).FullName)).Operate(operations);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        /// <summary>
        /// The set-up runs once, before any operation. Later operations then see what earlier ones
        /// left behind: nodes and csv use the parameters read by connect or serial, and declined
        /// counts writes since the start.
        /// </summary>
        public List<string> Operate(string[] operations)
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.MonoDevice.dll"));
            AppHelper.InitApplication();
            // the product's data that its set-up places in the application data: the protocol providers, the plug-in's screen
            // configuration and the device catalogue in the device's confFilePath
            ProductStart.InstallShippedData("MonoDevice");
            SimulatedDevice.Current = new SimulatedDevice { ObjectCode = 1001 };
            // The password is stored under index 1, the same number as the login level set below.
            SimulatedDevice.Current.Passwords[1] = "1111";
            Library.DataCycleMilliseconds = 20;
            // what the device catalogue of the PowerControl station sets for the chosen device and login level, the working
            // session that the plug-in asks for (SetInitLibrary) and the start's update of the protocol information
            AppAttributes.ID_HWs = new List<int> { 1001 };
            AppAttributes.Login = 1;
            AppAttributes.InitLibrary = 1;
            AppAttributes.UpdateProtocolInformationsOnDeviceAttributes();
            DeviceAttributes device = AppAttributes.FirstDeviceAttributes;
            // ConfFilePath is combined with the application data folder. The cast assumes Modbus
            // protocol information on the first device and throws InvalidCastException otherwise.
            string confFile = Path.Combine(AppFolderManager.AppDataFolder, ((ModbusProtocolInfos)device.ProtocolInformations).ConfFilePath);

            Localize.InitResManager();
            // the controller without the main window: its constructor's plug-in and handler of the plug-in's events
            var controller = (AppController)FormatterServices.GetUninitializedObject(typeof(AppController));
            SpecificBehaviorsManager plugIns = SpecificBehaviorsManager.CreateInstance(AppParamsHelper.GetSpecificBehaviorsNode(), AppFolderManager.AppDataFolder);
            // what the plug-in asks of the menus, seen before the controller answers it
            plugIns.SpecificBehaviorEvent += (SpecificBehavior sender, string key, Dictionary<string, object> parameters, out object value) =>
            {
                value = null;
                // Only enable requests are kept, so a later disable request leaves alone the keys
                // that upgrade checks.
                if (key == "enableMenuItems" && (bool)parameters["enabled"])
                    _enabledMenuItems = (List<string>)parameters["menuItemKeys"];
                // Counts the writes the plug-in asks for. The declined operation expects this
                // count to stay at zero.
                if (key == "WriteWriteableParameters")
                    _writeRequests++;
            };
            EventInfo plugInEvent = typeof(SpecificBehaviorsManager).GetEvent("SpecificBehaviorEvent", Any);
            // The controller's handler is bound by name with CreateDelegate, which throws if no
            // method of that name fits the event's type. It is attached through the event's add
            // accessor.
            plugInEvent.AddMethod.Invoke(plugIns, new object[] { Delegate.CreateDelegate(plugInEvent.EventHandlerType, controller, "_currentSpecificBehavior_SpecificBehaviorEvent") });
            // Init runs after both handlers are attached, so any event the plug-in raises while
            // starting already reaches them.
            plugIns.Init();
            typeof(AppController).GetField("_currentSpecificBehavior", Any).SetValue(controller, plugIns.GetFirstSpecificBehavior());
            var lines = new List<string>();
            ProtocolHelperMultiConfigurator helper = ProtocolHelperMultiConfigurator.GetInstance();
            foreach (string operation in operations)
            {
                // Starts at null for each operation. Logging and print pass it by ref.
                object result = null;
                switch (operation)
                {
                    // Silent and answering only switch the simulated USB link and add no line, so
                    // the expected lines count only the other operations.
                    case "silent":
                        SimulatedDevice.Current.UsbConnected = false;
                        continue;
                    case "answering":
                        SimulatedDevice.Current.UsbConnected = true;
                        continue;
                    case "connect":
                    case "serial":
                        // The device information is initialized before every connect, including
                        // one that follows a failed connect.
                        helper.InitializeMultiDeviceInfo(OperationType.OP_KEYOCONFIG, device);
                        string error = null;
                        // Serial chooses the serial port page instead of USB. The error callback
                        // receives the text of the first message marked as an error, if there is
                        // one.
                        bool completed = Wizard(() => helper.ExecGuiOperation(null, confFile), operation == "serial", e => error = e);
                        var read = (EntitiesBasedOperationInfo)helper.MultiDeviceInfo.DeviceInfos[0].Operations[0];
                        // A successful read gives "connect True OK 1": the wizard completed, the
                        // result is OK and there is one entity. A failed read appends the error
                        // text, as in "connect False KO 0 ...".
                        lines.Add("connect " + completed + " " + read.OpResult + " " + read.Entities.Count + (error == null ? "" : " " + error));
                        // Only a wizard that did not complete closes the session here. A completed
                        // connect leaves the session to the operations that follow.
                        if (!completed)
                            helper.CloseSession();
                        continue;
                    case "monitor":
                        // Starting and then stopping monitoring share one line, as in "monitor
                        // True True".
                        lines.Add("monitor " + helper.ExecBackgroundOperation(OperationType.OP_START_MONITORING) + " " + helper.ExecBackgroundOperation(OperationType.OP_STOP_MONITORING));
                        continue;
                    case "logging":
                        // Result goes in as true. The line shows the call's return value, not
                        // result.
                        result = true;
                        lines.Add("logging " + helper.ExecBackgroundOperation(OperationType.OP_ACTIVATE_LOGGING, ref result));
                        continue;
                    case "tests":
                        // The first step picks the first test in the list, sets its MSB to 50 and
                        // its LSB to the description of the second admitted value, selects the
                        // test and clicks Run. The second step records the form's first label and
                        // the two values the simulated device received, then closes the form, as
                        // in "tests 10: OK 50 1".
                        Dialog<TestForm>(controller.ExecuteTests,
                            f =>
                            {
                                var test = (ModbusTest)Find<ListBox>(f, l => true).Items[0];
                                test.Dato_2_MSB.SetValue("50");
                                test.Dato_2_LSB.SetValue(((cItemList)test.Dato_2_LSB.AdmittedVal.CollectionValue[1]).Description);
                                Find<ListBox>(f, l => true).SelectedIndex = 0;
                                return Click(f, "Run");
                            },
                            f => { lines.Add("tests " + Find<Label>(f, l => true).Text + " " + SimulatedDevice.Current.LastTestMsb + " " + SimulatedDevice.Current.LastTestLsb); f.Close(); return true; });
                        continue;
                    case "nodes":
                        // Takes the parameter tree from the first entity of the last read, so this
                        // operation needs a connect or serial before it.
                        var parameters = (ParametersTree)((EntitiesBasedOperationInfo)helper.MultiDeviceInfo.DeviceInfos[0].Operations[0]).Entities[0].Infos[0];
                        VisibleNodesManager.GetInstance().SetVisibleNodes(parameters.NodesTreeWithCategoriesAndParameters);
                        // Unchecking the first tree node and pressing OK leaves its visible node
                        // unchecked, which gives "nodes Measures False".
                        Dialog<TreeParamSelector>(controller.NodesVisibilitySelection,
                            f => { Find<TreeView>(f, t => true).Nodes[0].Checked = false; return Click(f, "OK"); });
                        lines.Add("nodes " + string.Join(",", VisibleNodesManager.GetInstance().GetVisibleNodes().Select(n => n.Desc + " " + n.IsChecked)));
                        continue;
                    case "versions":
                        // The uninitialized controller has no device, so it is given the one set
                        // up above before the dialog opens.
                        typeof(AppController).GetField("_deviceAttributes", Any).SetValue(controller, device);
                        Dialog<SupportedVersionsForm>(controller.ShowSupportedVersions,
                            f => { lines.Add("versions " + string.Join(" ", f.Controls[0].Controls.Cast<Control>().Select(c => c.Text))); return Click(f, "OK"); });
                        continue;
                    case "upload":
                        // AppController.UploadConfiguration hands the upload of this product to its plug-in
                        SimulatedDevice.Current.Write(1, 1, 2, 1, 20.5);
                        ParametersTree uploaded = null;
                        // Keeps the tree of the last event that carries one under "Pars"; events
                        // without a tree leave the earlier value. If no tree arrives, uploaded
                        // stays null and the Categories call below throws.
                        ProtocolEventRaisedHandler received = (id, pars) => uploaded = pars["Pars"] as ParametersTree ?? uploaded;
                        // ProtocolEventRaised is a static event, so the handler is removed once
                        // its line is written.
                        ProtocolHelperMultiConfigurator.ProtocolEventRaised += received;
                        lines.Add("upload " + plugIns.CustomUpload() + " " + uploaded.Categories.SelectMany(c => c.Parameters).Single(p => p.Description == "NominalCurrent").Value);
                        ProtocolHelperMultiConfigurator.ProtocolEventRaised -= received;
                        continue;
                    case "invalid":
                    case "valid":
                    case "declined":
                        // Invalid gets one error item, while valid and declined leave the project
                        // without errors.
                        var validity = new ProjectValidityGroup();
                        var projectValidity = new ProjectValidity(ProjectValidityGroup.ProjectOwnerId);
                        if (operation == "invalid")
                            projectValidity.AddError(new ValidityItem());
                        validity.SetProjectValidity(projectValidity);
                        typeof(AppController).GetField("_projectValidityGroup", Any).SetValue(controller, validity);
                        if (operation == "declined")
                        {
                            // the user answers No to the question, whose box offers Yes and No; the plug-in asks for no write
                            Dialog<Form>(controller.DownloadConfiguration, f => Click(f, "No"));
                            // The count covers every operation since Operate began, not just this
                            // download.
                            lines.Add("declined writes " + _writeRequests);
                            continue;
                        }
                        // the user confirms the messages of the download: what it tells, then what it asks and tells after
                        Func<Form, bool> confirm = f =>
                        {
                            lines.Add(operation + " download " + f.GetType().GetField("msgbox_text", Any).GetValue(f));
                            f.Controls.OfType<Button>().First().PerformClick();
                            return true;
                        };
                        // An invalid configuration shows one message. A valid one shows two: the
                        // question, then the result. Dialog throws if fewer boxes appear than
                        // steps are given.
                        Dialog(controller.DownloadConfiguration, operation == "invalid" ? new[] { confirm } : new[] { confirm, confirm });
                        continue;
                    case "firmware":
                        // No dialog is driven here. The line reads the simulated device's firmware
                        // version afterwards, as in "firmware 2.0".
                        controller.UpdateFirmware();
                        lines.Add("firmware " + SimulatedDevice.Current.FirmwareVersion);
                        continue;
                    case "login":
                        // the login level that the user chose in the device catalogue of the PowerControl station
                        AppAttributes.Login = 0;
                        controller.PcsChangeLogin();
                        // Recomputes the protocol information after the login change, so
                        // WorkingSession follows login 0, which gives "login session 0".
                        AppAttributes.UpdateProtocolInformationsOnDeviceAttributes();
                        lines.Add("login session " + ((ModbusProtocolInfos)device.ProtocolInformations).WorkingSession);
                        continue;
                    case "upgrade":
                        // Clears the forced disable before PcsEnabledUpdFrw, so the line can check
                        // for fwUpdate among the keys that the handler recorded. If no enable
                        // request was seen, _enabledMenuItems is null and Contains throws.
                        AppAttributes.ForceDisabledUpdFRW = 0;
                        controller.PcsEnabledUpdFrw();
                        lines.Add("upgrade " + _enabledMenuItems.Contains("fwUpdate"));
                        continue;
                    case "csv":
                        lines.Add(CsvExportRun.Export(controller, device));
                        continue;
                    case "print":
                        helper.ExecBackgroundOperation(OperationType.OP_PRINT_PARAMETERS, ref result, false);
                        // The line checks that the folder handed back in result is the log folder
                        // and that parameters.csv exists in it.
                        lines.Add("print " + (result as string == AppFolderManager.GetFolder(FolderTypes.LogFolder)) + " " + File.Exists(Path.Combine((string)result, "parameters.csv")));
                        continue;
                }
            }
            ProtocolHelperMultiConfigurator.ReleaseInstance();
            return lines;
        }

        /// <summary>
        /// Runs the operation while a user chooses the USB link, or the serial port where the device is, and ends the
        /// transfer with OK, or with Cancel when the transfer shows an error, which is handed on.
        /// </summary>
        private static bool Wizard(Func<bool> operation, bool serial, Action<string> error)
        {
            // Steps alternate between a check that a page is showing and an action on that page.
            // Dialog advances only when a step returns true, so a check step keeps waiting until
            // its page appears. With USB, both serial steps return true without doing anything.
            bool completed = false;
            Dialog<MainForm>(() => completed = operation(),
                f => Find<StepCommunicationType>(f, s => s.Visible) != null,
                f => { Find<RadioButton>(f, r => r.Text == (serial ? "Serial port" : "USB")).Checked = true; return true; },
                f => Click(f, "Next >"),
                f => !serial || Find<StepModbusSerial>(f, s => s.Visible) != null,
                f => { if (serial) Find<ComboBox>(f, c => c.Visible).Text = "/dev/ttyS" + SimulatedDevice.Current.ComPort; return !serial || Click(f, "Next >"); },
                f => Find<StepDataTransfer>(f, s => s.Visible) != null,
                f =>
                {
                    // Only the first message with the error icon counts: its text goes to the
                    // error callback and Cancel ends the wizard. Without one, OK ends it.
                    PrpProtocolOperations.PrpOperation failed = Find<PrpProtocolOperations>(f, g => true).Operations.FirstOrDefault(o => o.Icon == PrpProtocolOperations.PrpIcon.Error);
                    if (failed != null)
                        error(failed.Text);
                    return failed != null ? Click(f, "Cancel") : Click(f, "OK");
                });
            return completed;
        }

        private List<string> _enabledMenuItems;
        private int _writeRequests;

        private const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;

        /// <summary>Runs the operation while a user goes through the steps of its modal dialog.</summary>
        internal static void Dialog<TForm>(Action operation, params Func<TForm, bool>[] script) where TForm : Form
        {
            // The timer is a WinForms timer, so Tick runs on this thread's message loop, which the
            // modal dialog inside operation keeps pumping; the script therefore runs while
            // operation is blocked. A step that returns false is tried again every 50 ms. After 15
            // seconds the visible form is closed so that operation can return.
            int next = 0;
            DateTime deadline = DateTime.Now.AddSeconds(15);
            var timer = new Timer { Interval = 50 };
            timer.Tick += delegate
            {
                // Only the first visible form of type TForm is driven. With TForm set to Form, any
                // open form matches.
                TForm form = Application.OpenForms.OfType<TForm>().FirstOrDefault(f => f.Visible);
                if (form == null)
                    return;
                if (DateTime.Now > deadline)
                    form.Close();
                else if (next < script.Length && script[next](form))
                    next++;
            };
            timer.Start();
            // Returns only when the operation ends, which for a modal dialog means once the script
            // or the deadline closes it.
            operation();
            timer.Dispose();
            // A script cut short throws with the index of its next step; for example, a wizard
            // stuck on its first page gives "MainForm stopped at step 1".
            if (next != script.Length)
                throw new Exception(typeof(TForm).Name + " stopped at step " + next);
        }

        internal static bool Click(Control form, string text)
        {
            // Only an enabled button counts, so clicking a button that is still disabled returns
            // false and is tried again on the next tick.
            Button button = Find<Button>(form, b => b.Text == text && b.Enabled);
            if (button != null)
                button.PerformClick();
            return button != null;
        }

        /// <summary>
        /// Searches depth-first in the order of each parent's Controls. The first match wins, and
        /// null comes back when nothing matches.
        /// </summary>
        internal static T Find<T>(Control parent, Func<T, bool> match) where T : Control
        {
            foreach (Control c in parent.Controls)
            {
                if (c is T && match((T)c))
                    return (T)c;
                T found = Find(c, match);
                if (found != null)
                    return found;
            }
            return null;
        }
    }

    public class DeviceOperationTests
    {
        [Fact]
        public void ChangeDeviceReadsTheParametersThenTestsMonitorsPrintsShowsUpdatesAndChangesLogin()
        {
            // All operations run in one domain in the order given. Serial reports itself with a
            // connect line.
            List<string> lines = DeviceOperationRun.Run("serial", "tests", "monitor", "logging", "print", "nodes", "versions", "upgrade", "firmware", "login");

            Assert.Equal(new[] { "connect True OK 1", "tests 10: OK 50 1", "monitor True True", "logging True", "print True True", "nodes Measures False",
                "versions Model Modbus controller Upload all Download all Firmware update all OK", "upgrade True",
                "firmware 2.0", "login session 0" }, lines);
        }

        [Fact]
        public void UploadReadsTheDeviceAndDownloadIsRefusedWhileTheConfigurationHasErrors()
        {
            List<string> lines = DeviceOperationRun.Run("connect", "upload", "invalid", "valid");

            Assert.Equal(new[] { "connect True OK 1", "upload True 20.5", "invalid download The configuration has errors: it cannot be sent to the device",
                "valid download Send the configuration to the device?", "valid download The configuration was sent to the device" }, lines);
        }

        [Fact]
        public void DownloadDeclinedWithNoWritesNothing()
        {
            List<string> lines = DeviceOperationRun.Run("connect", "declined");

            Assert.Equal(new[] { "connect True OK 1", "declined writes 0" }, lines);
        }

        [Fact]
        public void DeviceThatDoesNotAnswerEndsWithItsErrorAndTheNextOperationRuns()
        {
            // Silent makes the first connect fail with the device's error text. Answering restores
            // the link, so the second connect in the same domain succeeds.
            List<string> lines = DeviceOperationRun.Run("silent", "connect", "answering", "connect");

            Assert.Equal(new[] { "connect False KO 0 No device answers on the port (Error_No_disp)", "connect True OK 1" }, lines);
        }
    }
}
