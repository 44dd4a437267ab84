/*
 * Runs operations on the panel of the multi-device product, each call in a fresh application
 * domain made by PelsarioPanelTests.Run, so the application start and the helper singleton begin
 * anew each time. Read and Flash drive the protocol wizard with DeviceOperationRun.Dialog and end
 * it with EndTransfer. Read talks to a serial device reached through a pair of socat
 * pseudo-terminals, and Flash to a boot device added to BootDevice.Bus. PrepareDownload builds the
 * download of a new plant without any wizard. Each returns one string that its fact compares in
 * full.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core;
using CalraVia.Core.FileManagement;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;
using CalraVia.Protocol.ProtocolManager.GUI.UI;
using HIDBootLoader;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>Operations on the Pelsario panel of the multi-device product, each in an application domain of its own.</summary>
    public class PelsarioPanelRun : MarshalByRefObject
    {
        /// <summary>
        /// Reads the device information as AppController.RequestDeviceInfo hands it to ProtocolHelperMultiConfigurator in a
        /// mono-device configurator of the panel (no product ships one); the user picks the serial port where the device
        /// is and ends the transfer with OK, or with Cancel after an error. Gives the wizard's result and its list of messages.
        /// </summary>
        public string Read(string port)
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.MultiDevice.dll"));
            AppHelper.InitApplication();
            // Switches to a mono-device configurator after the application start and before the
            // shipped data is installed.
            AppAttributes.ApplicationType = AppType.MonoConfigurator;
            ProductStart.InstallShippedData("MultiDevice");
            ProtocolHelperMultiConfigurator helper = ProtocolHelperMultiConfigurator.GetInstance();
            // A single device with a new Guid, read with OP_DEVINFO on the first device's
            // attributes.
            helper.InitializeMultiDeviceInfo(new List<Device> { new Device(Guid.NewGuid()) }, OperationType.OP_DEVINFO, AppAttributes.FirstDeviceAttributes, null);
            bool completed = false;
            string text = null;
            // RequestDeviceInfos blocks while the modal wizard is open. Completed is filled
            // through its out parameter once the wizard closes.
            DeviceOperationRun.Dialog<MainForm>(() => helper.RequestDeviceInfos(null, out completed),
                f => DeviceOperationRun.Find<StepCommunicationType>(f, s => s.Visible) != null,
                f => { DeviceOperationRun.Find<RadioButton>(f, r => r.Text == "Serial port").Checked = true; return DeviceOperationRun.Click(f, "Next >"); },
                f => DeviceOperationRun.Find<StepSerialPort>(f, s => s.Visible) != null,
                f => { DeviceOperationRun.Find<ComboBox>(f, c => c.Visible).Text = port; return DeviceOperationRun.Click(f, "Next >"); },
                f => DeviceOperationRun.Find<StepDataTransfer>(f, s => s.Visible) != null,
                f => EndTransfer(f, out text));
            ProtocolHelperMultiConfigurator.ReleaseInstance();
            // For example, "True Read device information...|...|Operation completed".
            return completed + " " + text;
        }

        /// <summary>The data-transfer page: its list of messages, then OK, or Cancel after an error.</summary>
        private static bool EndTransfer(MainForm form, out string text)
        {
            // Joins the messages with | in their order. Any message with the error icon makes the
            // step press Cancel, and otherwise OK. The click's result is the step's result, so a
            // disabled button makes Dialog try again, and text is set anew on each try.
            IList<PrpProtocolOperations.PrpOperation> operations = DeviceOperationRun.Find<PrpProtocolOperations>(form, g => true).Operations;
            text = string.Join("|", operations.Select(o => o.Text));
            return DeviceOperationRun.Click(form, operations.Any(o => o.Icon == PrpProtocolOperations.PrpIcon.Error) ? "Cancel" : "OK");
        }

        /// <summary>
        /// AppController.UpdateFirmware of the panel in a mono-device configurator, while the device waits in boot mode on the
        /// USB ids of its bootloader (HID, in appParams); the user picks USB and ends the transfer with OK. Gives the wizard's
        /// list of messages and the device's memory.
        /// </summary>
        public string Flash()
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.MultiDevice.dll"));
            AppHelper.InitApplication();
            AppAttributes.ApplicationType = AppType.MonoConfigurator;
            ProductStart.InstallShippedData("MultiDevice");
            // the firmware extra (dir 9) that the device's installation places in its folder, read as the start reads it
            DeviceAttributes attributes = AppAttributes.FirstDeviceAttributes;
            // A new temporary folder holding one hex file is packed into the restore folder as the
            // extra for dir 9. InitDefaultExtras then reads that extra.
            string firmware = AppFolderManager.CreateMyTempFolderName();
            Directory.CreateDirectory(firmware);
            File.WriteAllLines(Path.Combine(firmware, "panel.hex"), new[] { ":020000040001F9", ":04000000DEADBEEFC4", ":00000001FF" });
            ExtraFileManager.BuildExtraFile(firmware, attributes.CfgRestoreFolder, "EXTRAS_PASSWORD_PLACEHOLDER", "9");
            attributes.InitDefaultExtras();
            var device = new BootDevice("04D8", "003C", new Guid("4d1e55b2-f16f-11cf-88cb-001111000030"));
            // The boot device joins the bus before the controller starts.
            BootDevice.Bus.Add(device);

            Localize.InitResManager();
            AppController controller = PlantJobsRun.StartController(PlantDataFlowHelper.GetInstance());
            // The private InitMonoConfigApplicationCommon is called by reflection after the
            // controller has started.
            typeof(AppController).GetMethod("InitMonoConfigApplicationCommon", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(controller, null);
            string text = null;
            DeviceOperationRun.Dialog<MainForm>(controller.UpdateFirmware,
                f => DeviceOperationRun.Find<StepCommunicationType>(f, s => s.Visible) != null,
                f => { DeviceOperationRun.Find<RadioButton>(f, r => r.Text == "USB").Checked = true; return DeviceOperationRun.Click(f, "Next >"); },
                f => DeviceOperationRun.Find<StepDataTransfer>(f, s => s.Visible) != null,
                f => EndTransfer(f, out text));
            ProtocolHelperMultiConfigurator.ReleaseInstance();
            // Each memory cell prints as its address in hex, then its byte as two hex digits, with
            // cells joined by commas.
            return text + " " + string.Join(",", device.Memory.Select(cell => cell.Key.ToString("X") + "=" + cell.Value.ToString("X2")));
        }

        /// <summary>
        /// What AppController.DownloadConfiguration hands to the protocol manager for the panel of a plant, whose product
        /// has no plug-in for it: the files of the download and the configuration in the first, read back.
        /// </summary>
        public string PrepareDownload()
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.MultiDevice.dll"));
            AppHelper.InitApplication();
            ProductStart.InstallShippedData("MultiDevice");
            PlantDataFlowHelper flow = PlantDataFlowHelper.GetInstance();
            flow.NewPlant();
            Guid guid = Guid.NewGuid();
            // The plant gets one device with the key "2001_2_1" and the Guid used for every later
            // lookup.
            flow.CreateDeviceDataFlowHelper(guid, "2001_2_1");
            var project = new XmlDocument();
            project.LoadXml("<configurator><device>2001</device><setup><projectName>Hall</projectName><clock><timezone>1</timezone></clock></setup></configurator>");
            flow.GetDeviceDataFlowHelper(guid).SetProjectXml(project);
            // A file in folder "5" of the device's working folder becomes the second extra of the
            // download.
            string logo = Path.Combine(flow.GetDeviceDataFlowHelper(guid).GetWorkingFolder, "5");
            Directory.CreateDirectory(logo);
            File.WriteAllText(Path.Combine(logo, "logo.txt"), "logo");
            var devices = new List<Device> { new Device(guid) };
            string folder = AppFolderManager.CreateMyTempFolderName();
            Directory.CreateDirectory(folder);
            ProtocolHelperMultiConfigurator helper = ProtocolHelperMultiConfigurator.GetInstance();
            Dictionary<Guid, BTFileInfo> projects;
            // Fills projects for each device, which InitializeMultiDeviceInfoForDownload then
            // needs, so the two calls must stay in this order.
            helper.SetupExtraForDownloadOperation(devices, flow, folder, out projects);
            helper.InitializeMultiDeviceInfoForDownload(devices, projects, flow);
            var download = (FileBasedOperationInfo)helper.MultiDeviceInfo.DeviceInfos[0].Operations[0];
            string content = AppFolderManager.CreateMyTempFolderName();
            Directory.CreateDirectory(content);
            // Unpacks the first file sent with the application's extra password. Its project.xml
            // is read back into the same XmlDocument, replacing the project loaded above.
            ExtraFileManager.GetExtraContent(download.FileListTx[0], content, AppAttributes.ExtraPassword);
            project.Load(Path.Combine(content, "project.xml"));
            // Gives the op code, then each file as its dir and name, then the project as sent. In
            // the fact's expected text, projectName is sent as name and clock/timezone as
            // timezone.
            return download.OpCode + " " + string.Join(",", download.FileListTx.Select(f => f.ExtraXmlInfo.Dir + " " + Path.GetFileName(f.FullPath)))
                + " " + project.DocumentElement.OuterXml;
        }
    }

    public class PelsarioPanelTests
    {
        /// <summary>
        /// Creates the instance inside the new domain and hands its proxy to the operation. The
        /// finally block unloads the domain even when the operation throws.
        /// </summary>
        private static string Run(Func<PelsarioPanelRun, string> operation)
        {
            AppDomain domain = AppDomain.CreateDomain("Pelsario panel", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                return operation((PelsarioPanelRun)domain.CreateInstanceAndUnwrap(typeof(PelsarioPanelRun).Assembly.FullName, typeof(PelsarioPanelRun).FullName));
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        [Fact]
        public void DownloadSendsTheProjectAsTheConfigurationExtraBeforeTheDeviceExtras()
        {
            Assert.Equal("OP_DOWNLOAD 0 0.xtz,5 5.xtz <configurator><device>2001</device><name>Hall</name><timezone>1</timezone></configurator>", Run(r => r.PrepareDownload()));
        }

        [Fact]
        public void FirmwareUpdateFlashesTheDeviceFoundInBootModeThroughItsBootloader()
        {
            Assert.Equal("Firmware update...|Downloading|Verifying|Operation completed 10000=DE,10001=AD,10002=BE,10003=EF", Run(r => r.Flash()));
        }

        [Fact]
        public void ReadDeviceInformationOfAPelsarioDeviceOnItsSerialPortThenOfADeviceThatDoesNotAnswer()
        {
            // Both link names include the process id, so runs in different processes use different
            // paths.
            string host = Path.Combine(Path.GetTempPath(), "pelsario-info-host-" + Process.GetCurrentProcess().Id);
            string devicePort = Path.Combine(Path.GetTempPath(), "pelsario-info-device-" + Process.GetCurrentProcess().Id);
            // Socat joins two raw pseudo-terminals and links them at these paths. Read uses the
            // host end and the simulated device the other.
            Process socat = Process.Start(new ProcessStartInfo("socat", string.Format("pty,raw,echo=0,vmin=0,vtime=1,link={0} pty,raw,echo=0,vmin=0,vtime=1,link={1}", host, devicePort)) { UseShellExecute = false });
            // Waits at most 50 times 100 ms, five seconds, for both links. It goes on even if they
            // never appear.
            for (int i = 0; i < 50 && !(File.Exists(host) && File.Exists(devicePort)); i++)
                Thread.Sleep(100);
            var device = new PelsarioDevice.PelsarioDevice();
            try
            {
                device.Start(devicePort);
                Assert.Equal("True Read device information...|Object model 300, firmware 2.1.7, hardware 1.0.3, state 1, buffer 64 bytes|Operation completed", Run(r => r.Read(host)));
                // With the device silent, the second read ends with Cancel and a receive timeout
                // message, and the wizard reports False.
                device.Responding = false;
                Assert.Equal("False Read device information...|The device does not answer: GenericError RXTimeout", Run(r => r.Read(host)));
            }
            finally
            {
                // Stops the device before killing socat, then waits for socat to exit.
                device.Stop();
                socat.Kill();
                socat.WaitForExit();
            }
        }
    }
}
