/*
 * Drives ProtocolManagerGUI through its background operations and its wizard, with FakeProvider as
 * the loaded provider. Devices builds the MultiDeviceInfo and providers configuration that point
 * the manager at that provider. LaunchGUI runs the wizard while a WinForms timer plays a script of
 * steps against the visible MainForm. Each step returns true once it has acted, and only then does
 * the script move on. Each test instance uses its own temp folder, which is deleted on Dispose.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager.BMManager;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;
using CalraVia.Protocol.ProtocolManager.GUI.UI;
using Xunit;

namespace CalraVia.Protocol.ProtocolManager.GUI.Tests
{
    public class ProtocolManagerGUITests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "pmgui-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// The folder may never have been created, hence the existence check before the recursive
        /// delete.
        /// </summary>
        public void Dispose()
        {
            if (Directory.Exists(_folder))
                Directory.Delete(_folder, true);
        }

        /// <summary>The devices and the providers configuration, as the host hands them.</summary>
        private static MultiDeviceInfo Devices(SingleDeviceInfo device, params ProtocolOperationInfo[] ops)
        {
            XmlDocument doc = new XmlDocument();
            // Component id 3 matches ManagedProtocolProviderId below, and names this test assembly
            // and namespace as the source of FakeProvider.
            doc.LoadXml("<components><component id=\"3\" name=\"FakeProvider\"><namespace>CalraVia.Protocol.ProtocolManager.GUI.Tests</namespace>" +
                        "<path>CalraVia.Protocol.ProtocolManager.GUI.Tests.dll</path></component></components>");
            // Each call gives the device a fresh Guid and appends the given operations to it.
            device.Guid = Guid.NewGuid();
            device.Operations.AddRange(ops);
            MultiDeviceInfo mInfo = new MultiDeviceInfo { ManagedProtocolProviderId = "3", ProvidersConfiguration = doc.DocumentElement };
            mInfo.AddDevice(device);
            return mInfo;
        }

        private bool LaunchGUI(ProtocolManagerGUI pm, MultiDeviceInfo mInfo, params Func<MainForm, bool>[] script)
        {
            int next = 0;
            // Deadline of 15 seconds for the whole script, counted from the launch.
            DateTime deadline = DateTime.Now.AddSeconds(15);
            Timer timer = new Timer { Interval = 50 };
            timer.Tick += delegate
            {
                MainForm form = Application.OpenForms.OfType<MainForm>().FirstOrDefault();
                // Ticks do nothing until the main form exists and is shown.
                if (form == null || !form.Visible)
                    return;
                // Past the deadline the form is closed to end the run, and the step count check
                // below then fails.
                if (DateTime.Now > deadline)
                    form.Close();
                else if (next < script.Length && script[next](form))
                    next++;
            };
            timer.Start();
            bool completed;
            // The script runs on timer ticks while this call is running; completed reports whether
            // the wizard ended with success.
            pm.LaunchGUI(null, null, "Test", "en", "CalraVia", _folder, mInfo, UPNPSelectionMode.NoUPNPSelectedInitially,
                _folder, 2, "UTC", 0, false, true, out completed);
            timer.Dispose();
            // the host's message loop goes on: the transfer thread's last updates of the closed page run
            for (int i = 0; i < 20; i++)
            {
                // Twenty passes of 25 ms pump about half a second of pending messages.
                Application.DoEvents();
                System.Threading.Thread.Sleep(25);
            }
            // All steps must have run, or the wizard ended before the script finished.
            Assert.Equal(script.Length, next);
            return completed;
        }

        /// <summary>
        /// Depth-first search in control order that checks each control before its children and
        /// returns the first match, or null.
        /// </summary>
        private static T Find<T>(Control parent, Func<T, bool> match) where T : Control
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

        private static Func<MainForm, bool> Click(string buttonText)
        {
            return f =>
            {
                // Only an enabled button with exactly this text counts, so the step waits while
                // the button is disabled or absent.
                Button b = Find<Button>(f, x => x.Text == buttonText && x.Enabled);
                if (b != null)
                    b.PerformClick();
                return b != null;
            };
        }

        private static Func<MainForm, bool> On<T>(Action<T> action = null) where T : Step
        {
            return f =>
            {
                // Waits for a visible step page of type T, then runs the optional action once on
                // it.
                T step = Find<T>(f, s => s.Visible);
                if (step != null && action != null)
                    action(step);
                return step != null;
            };
        }

        private static Func<MainForm, bool> Check(string radioText)
        {
            // Assumes the radio button is already on the form, since the result of Find is used
            // without a null check.
            return f => { Find<RadioButton>(f, r => r.Text == radioText).Checked = true; return true; };
        }

        [Fact]
        public void BackgroundOperationsReachTheProviderAndHandBackResultsAndEvents()
        {
            ProtocolManagerGUI pm = new ProtocolManagerGUI();
            List<string> events = new List<string>();
            pm.NotifyToVC3 += (id, pars) => events.Add(id + ":" + pars["ParameterTypes"]);
            pm.InitCoreParameters(Devices(new MODBUSSingleDeviceInfo()), _folder, "en", "UTC", 2, _folder, 0, "CalraVia");
            // The temp folder is created here so that the test can check that the background
            // operations remove it.
            string tmp = ProtocolManagerContext.ProjectTmpFolder;
            Directory.CreateDirectory(tmp);

            pm.LaunchInBackground(OperationType.OP_START_MONITORING);
            object enable = true;
            pm.LaunchInBackground(OperationType.OP_ACTIVATE_LOGGING, ref enable);
            object path = null;
            // Passing true makes the provider return the forced file name through the ref
            // argument.
            pm.LaunchInBackground(OperationType.OP_PRINT_PARAMETERS, ref path, true);
            pm.LaunchInBackground(OperationType.OP_BM_GET_PARAMETERS);

            Assert.True(FakeProvider.Last.Monitoring);
            Assert.True(FakeProvider.Last.Logging);
            Assert.Equal("params-forced.xls", path);
            // Only the writable-parameters event reaches NotifyToVC3, shown as id:ParameterTypes.
            Assert.Equal(new[] { "ParametersUpdatedEvent:WritableParameters" }, events);
            Assert.False(Directory.Exists(tmp));
            pm.Dispose();
            // Disposing the manager clears the current provider.
            Assert.Null(ProtocolManagerContext.CurrentProtocolProvider);
        }

        [Fact]
        public void WizardConnectsOnTheChosenPortRunsTheOperationsAndEndsWithOkOrCancel()
        {
            ProtocolManagerGUI pm = new ProtocolManagerGUI { ID_HWs = new List<int> { 12 } };
            MODBUSSingleDeviceInfo device = new MODBUSSingleDeviceInfo();
            EntitiesBasedOperationInfo getAll = new EntitiesBasedOperationInfo(OperationType.GetAllParams);
            bool completed = LaunchGUI(pm, Devices(device, getAll),
                On<StepCommunicationType>(), Check("Serial port"), Click("Next >"),
                On<StepModbusSerial>(s => Find<ComboBox>(s, c => true).Text = "/dev/ttyS7"), Click("< Back"),
                On<StepCommunicationType>(), Click("Next >"),
                On<StepModbusSerial>(), Click("Next >"),
                On<StepDataTransfer>(), Click("OK"));

            Assert.True(completed);
            Assert.Equal("/dev/ttyS7@1", FakeProvider.Last.Port);
            Assert.Equal(7, device.ChannelInfo.ComPortNum);
            Assert.Equal(OperationResult.OK, getAll.OpResult);
            // Infos[1] is writeable, the second value returned by GetAllDeviceParameters.
            Assert.Equal("writeable", getAll.Entities[0].Infos[1]);

            // the firmware page, whose file the host gave, is passed over; cancel ends the run
            FileBasedOperationInfo firmware = new FileBasedOperationInfo(OperationType.FirmwareUpdate);
            firmware.FileListTx.Add(new BTFileInfo { FullPath = "fw.hex" });
            completed = LaunchGUI(pm, Devices(new MODBUSSingleDeviceInfo(), firmware),
                On<StepCommunicationType>(), Click("Cancel"));
            Assert.False(completed);
            // After cancelling, the OK/Cancel mode is Confirm.
            Assert.Equal(OKCancelMode.Confirm, Common.ProtocolManagerContextGUI.OkCancelButtonMode);
        }

        [Fact]
        public void DeviceFoundInBootModeGoesStraightToTheTransferThroughItsBootloader()
        {
            ProtocolManagerGUI pm = new ProtocolManagerGUI();
            PELSARIOSingleDeviceInfo device = new PELSARIOSingleDeviceInfo
            {
                BootloaderToolId = "TST", BootloaderVid = "04D8", BootloaderPid = "003C", BootloaderDeviceGuid = Guid.NewGuid().ToString()
            };
            // The TST tool's Init gives 0 for Vid 04D8, so the device counts as being in boot mode
            // and the wizard goes from the communication page straight to the transfer page.
            bool completed = LaunchGUI(pm, Devices(device, new FileBasedOperationInfo(OperationType.FirmwareUpdateBM)),
                On<StepCommunicationType>(), Check("USB"), Click("Next >"),
                On<StepDataTransfer>(), Click("OK"));

            Assert.True(completed);
            Assert.True(device.IsInBootMode);
            Assert.Contains("FirmwareUpdateBootloader", FakeProvider.Last.Calls);
        }

        [Fact]
        public void RefusedOperationIsReportedAndEndsKO()
        {
            // in the wizard the refused operation ends KO in the page's log, which the page shows in front and wholly within it, and OK does not complete the flow
            ProtocolManagerGUI pm = new ProtocolManagerGUI();
            EntitiesBasedOperationInfo getAll = new EntitiesBasedOperationInfo(OperationType.GetAllParams);
            PrpProtocolOperations grid = null;
            StepDataTransfer page = null;
            Control front = null;
            bool inPage = false;
            // Makes GetAllDeviceParameters throw; it is reset once the wizard returns.
            FakeProvider.RefuseReading = true;
            bool completed = LaunchGUI(pm, Devices(new MODBUSSingleDeviceInfo(), getAll),
                On<StepCommunicationType>(), Check("USB"), Click("Next >"),
                On<StepDataTransfer>(s => grid = Find<PrpProtocolOperations>(page = s, g => true)),
                f =>
                {
                    // Takes the control at the horizontal middle and a quarter of the height of
                    // the operations grid, which is expected to be the log ListBox.
                    front = grid.GetChildAtPoint(new System.Drawing.Point(grid.Width / 2, grid.Height / 4));
                    // Maps the grid's client area to screen coordinates and then into the page,
                    // and checks that the page's client area contains all of it.
                    inPage = page.ClientRectangle.Contains(page.RectangleToClient(grid.RectangleToScreen(grid.ClientRectangle)));
                    return Click("OK")(f);
                });
            FakeProvider.RefuseReading = false;

            Assert.False(completed);
            Assert.Equal(OperationResult.KO, getAll.OpResult);
            Assert.Contains(grid.Operations, op => op.Icon == PrpProtocolOperations.PrpIcon.Error && op.Text == "err.ValueRefused");
            Assert.Contains("[Error] err.ValueRefused", Assert.IsType<ListBox>(front).Items.Cast<string>());
            Assert.True(inPage, "the log list lies wholly within the page");

            // afterwards, without the wizard, the provider's refusal goes to the log through SendErrorLog and the call fails
            object arg = null;
            BTException ex = Assert.Throws<BTException>(() =>
                pm.LaunchInBackground(OperationType.OP_BM_SET_PARAMETERS, ref arg, new Hashtable { { "readOnly", "1" } }));

            Assert.Equal((int)FakeErrorCodes.ValueRefused, ex.ErrorCode);
            Assert.Equal(typeof(FakeErrorCodes), ex.ErrorEnumType);
            // The refusal is written to the logger's file with the eAlert level.
            Assert.Contains("[eAlert] err.ValueRefused", File.ReadAllText(ProtocolManagerContext.MyLogger.FilePath));
            pm.Dispose();
        }
    }
}
