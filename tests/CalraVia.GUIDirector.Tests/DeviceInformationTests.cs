using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using CalraVia.Core;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;
using CalraVia.Protocol.ProtocolManager.GUI.UI;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Reads the device information of the Pelsario panel of the multi-device product as AppController.RequestDeviceInfo
    /// hands it to ProtocolHelperMultiConfigurator in a mono-device configurator, in an application domain of its own;
    /// the user picks the serial port where the device is and ends the transfer with OK.
    /// </summary>
    public class DeviceInformationRun : MarshalByRefObject
    {
        public string Read(string port)
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.MultiDevice.dll"));
            AppHelper.InitApplication();
            AppAttributes.ApplicationType = AppType.MonoConfigurator;
            string providers = Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.ProtocolManagerConfPath);
            Directory.CreateDirectory(Path.GetDirectoryName(providers));
            File.WriteAllText(providers, "<components><component id='1' name='PelsarioProtocol'><namespace>CalraVia.Protocol.ProtocolManager.Providers.Pelsario</namespace>" +
                "<path>CalraVia.Protocol.ProtocolManager.Providers.Pelsario.dll</path></component></components>");
            ProtocolHelperMultiConfigurator helper = ProtocolHelperMultiConfigurator.GetInstance();
            helper.InitializeMultiDeviceInfo(new List<Device> { new Device(Guid.NewGuid()) }, OperationType.OP_DEVINFO, AppAttributes.FirstDeviceAttributes, null);
            bool completed = false;
            string text = null;
            DeviceOperationRun.Dialog<MainForm>(() => helper.RequestDeviceInfos(null, out completed),
                f => DeviceOperationRun.Find<StepCommunicationType>(f, s => s.Visible) != null,
                f => { DeviceOperationRun.Find<RadioButton>(f, r => r.Text == "Serial port").Checked = true; return DeviceOperationRun.Click(f, "Next >"); },
                f => DeviceOperationRun.Find<StepSerialPort>(f, s => s.Visible) != null,
                f => { DeviceOperationRun.Find<ComboBox>(f, c => c.Visible).Text = port; return DeviceOperationRun.Click(f, "Next >"); },
                f => DeviceOperationRun.Find<StepDataTransfer>(f, s => s.Visible) != null,
                f =>
                {
                    text = string.Join("|", DeviceOperationRun.Find<PrpProtocolOperations>(f, g => true).Operations.Select(o => o.Text));
                    return DeviceOperationRun.Click(f, "OK");
                });
            ProtocolHelperMultiConfigurator.ReleaseInstance();
            return completed + " " + text;
        }
    }

    public class DeviceInformationTests
    {
        [Fact]
        public void ReadDeviceInformationOfAPelsarioDeviceOnItsSerialPort()
        {
            string host = Path.Combine(Path.GetTempPath(), "pelsario-info-host-" + Process.GetCurrentProcess().Id);
            string devicePort = Path.Combine(Path.GetTempPath(), "pelsario-info-device-" + Process.GetCurrentProcess().Id);
            Process socat = Process.Start(new ProcessStartInfo("socat", string.Format("pty,raw,echo=0,vmin=0,vtime=1,link={0} pty,raw,echo=0,vmin=0,vtime=1,link={1}", host, devicePort)) { UseShellExecute = false });
            for (int i = 0; i < 50 && !(File.Exists(host) && File.Exists(devicePort)); i++)
                Thread.Sleep(100);
            var device = new PelsarioDevice.PelsarioDevice();
            AppDomain domain = AppDomain.CreateDomain("device information", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                device.Start(devicePort);
                string result = ((DeviceInformationRun)domain.CreateInstanceAndUnwrap(typeof(DeviceInformationRun).Assembly.FullName, typeof(DeviceInformationRun).FullName)).Read(host);

                Assert.Equal("True Read device information...|Object model 300, firmware 2.1.7, hardware 1.0.3, state 1, buffer 64 bytes|Operation completed", result);
            }
            finally
            {
                AppDomain.Unload(domain);
                device.Stop();
                socat.Kill();
                socat.WaitForExit();
            }
        }
    }
}
