/*
 * Drives a ModbusBehavior only through IncomingCallHandler and plays the host by answering its
 * SpecificBehaviorEvent. The handler records every event in order and serves data keys from a
 * ModbusHost's provider. Screen creates that host, turns the provider's parameter trees into
 * GUIMasterData through the behaviour and saves it as sdc.xml in a fresh temporary folder. The
 * tests then check menus, step visibility, curve polling, firmware update, download and upload,
 * and error handling. The device state is kept in the shared SimulatedDevice.Current.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using Calravia.ModBusCurve;
using Calravia.ModBusLibrary;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.SDCCore;
using CalraVia.GUI.CurveRenderer;
using CalraVia.Protocol.ProtocolManager.Providers.Modbus.WM.Tests;
using CalraVia.SdcComponent;
using CalraVia.SpecificBehaviorManager;
using Xunit;

namespace CalraVia.ModbusBehavior.Tests
{
    public class ModbusBehaviorTests
    {
        /// <summary>
        /// Every event key with its parameters, in the order the behaviour raised them; the tests
        /// look at the first, last or leading entries.
        /// </summary>
        readonly List<KeyValuePair<string, Dictionary<string, object>>> _events = new List<KeyValuePair<string, Dictionary<string, object>>>();
        readonly ModbusBehavior _behavior = new ModbusBehavior { ConfFileFullPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ModbusGraphic.xml") };
        /// <summary>
        /// Stays null until Screen runs, yet the handler dereferences it for GetDataForControl,
        /// WriteWriteableParameters and GetWriteableParameters, so a test must call Screen before
        /// the behaviour raises those keys.
        /// </summary>
        ModbusHost _host;
        string _screenFolder;

        public ModbusBehaviorTests()
        {
            // the host's side of the behaviour's events: curve data come from the Modbus provider
            _behavior.SpecificBehaviorEvent += (SpecificBehavior sender, string key, Dictionary<string, object> pars, out object returnValue) =>
            {
                _events.Add(new KeyValuePair<string, Dictionary<string, object>>(key, pars));
                returnValue = null;
                // Keys the handler does not match leave returnValue null.
                // RetrieveWritableParameters always answers with one entry whose value is "250",
                // which the download test later finds on the simulated device.
                if (key == "GetDataForControl")
                    returnValue = _host.Provider.GetDataForGraphicControl(pars["RenderingMode"]);
                else if (key == "ShowMessage")
                    returnValue = true;
                else if (key == "RetrieveWritableParameters")
                    returnValue = new Hashtable { { "PNW|2|2|1|1|0", "250" } };
                else if (key == "WriteWriteableParameters")
                    _host.Provider.WriteWriteableParams((Hashtable)pars["Ht"]);
                else if (key == "GetWriteableParameters")
                    _host.Provider.GetWriteableParams();
            };
        }

        /// <summary>
        /// Fails the test unless the behaviour answers OK, then returns whatever value it put out.
        /// </summary>
        object Call(string key, Dictionary<string, object> pars = null)
        {
            object value;
            Assert.Equal(SpecificCallResult.OK, _behavior.IncomingCallHandler(key, pars, out value));
            return value;
        }

        /// <summary>
        /// Finds the most recent event with this key whose bool flag equals the given value and
        /// returns its menuItemKeys list; Last throws if no such event was raised.
        /// </summary>
        List<string> LastKeys(string eventKey, string flag, bool value)
        {
            return (List<string>)_events.Last(e => e.Key == eventKey && (bool)e.Value[flag] == value).Value["menuItemKeys"];
        }

        /// <summary>
        /// The provider returns readable, writeable and curve-presence trees at indexes 0, 1 and 2.
        /// Here they are converted for language "en" with disabledfrw 0, and the result is saved
        /// under a new GUID folder so that sdc.xml and its side files can be loaded back.
        /// </summary>
        XmlDocument Screen()
        {
            _host = new ModbusHost();
            object[] trees = _host.Provider.GetAllDeviceParameters();
            GUIMasterData data = (GUIMasterData)Call("convertParameterTreeToGMData", new Dictionary<string, object>
            {
                { "readablePars", trees[0] }, { "writeablePars", trees[1] }, { "curvesPresence", trees[2] }, { "language", "en" }, { "disabledfrw", 0 }
            });
            _screenFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            data.Save(_screenFolder, "sdc.xml");
            XmlDocument sdc = new XmlDocument();
            sdc.Load(Path.Combine(_screenFolder, "sdc.xml"));
            return sdc;
        }

        [Fact]
        public void MenusAndStepsFollowThePageAndTheLoginLevel()
        {
            // Init is expected to raise enableMenuItems twice, once with enabled true
            // (changeDevice among the keys) and once with false (beginMonitoring among them).
            _behavior.Init();
            Assert.Contains("changeDevice", LastKeys("enableMenuItems", "enabled", true));
            Assert.Contains("beginMonitoring", LastKeys("enableMenuItems", "enabled", false));
            // Once the component reports btRdStarted, beginMonitoring moves to the enabled set and
            // fwUpdate is in the disabled one.
            Call("componentStartedOrStopped", new Dictionary<string, object> { { "componentStartedOrStoppedIdEvent", "btRdStarted" } });
            Assert.Contains("beginMonitoring", LastKeys("enableMenuItems", "enabled", true));
            Assert.Contains("fwUpdate", LastKeys("enableMenuItems", "enabled", false));

            // Login level 0 is expected to hide exactly fwUpdate and testExecution, in that order,
            // and to raise setInitLibrary carrying 0 although InitLibrary was passed as null.
            Call("SetLoginParameters", new Dictionary<string, object> { { "Login", (int?)0 }, { "InitLibrary", null } });
            Assert.Equal(new[] { "fwUpdate", "testExecution" }, LastKeys("showMenuItems", "show", false));
            Assert.Equal(0, _events.Last(e => e.Key == "setInitLibrary").Value["initLibrary"]);

            // Built after the login, so step 1 is visible and steps 2 and 5 are hidden. The
            // writeable parameters are in a separate file whose name comes from the xmlfilename
            // attribute, relative to the screen folder.
            XmlDocument sdc = Screen();
            Assert.Equal("true", sdc.SelectSingleNode("/sdc/steps/step[@id='1']/@visible").Value);
            Assert.Equal("false", sdc.SelectSingleNode("/sdc/steps/step[@id='2']/@visible").Value);
            Assert.Equal("false", sdc.SelectSingleNode("/sdc/steps/step[@id='5']/@visible").Value);
            Assert.Equal("idn", sdc.SelectSingleNode("/sdc/items/*/CurveRenderer[@id='5']/@type").Value);
            XmlDocument writeable = new XmlDocument();
            writeable.Load(Path.Combine(_screenFolder, sdc.SelectSingleNode("/sdc/items/*/BTWriteableParametersManager/@xmlfilename").Value));
            Assert.Equal("float", writeable.SelectSingleNode("//parameter[@id='PNW|2|1|1|1|0']/@type").Value);
        }

        [Fact]
        public void CurveComponentsPollTheDeviceCurvesThroughTheBehaviour()
        {
            XmlDocument sdc = Screen();
            // These three nominal values later appear, in document order, as the Nominal of the
            // IT, IG and IDn curves.
            SimulatedDevice.Current.Write(1, 1, 2, 1, 20.0);
            SimulatedDevice.Current.Write(2, 1, 3, 1, 0.4);
            SimulatedDevice.Current.Write(2, 1, 3, 2, 0.05);
            // Each CurveRenderer node becomes a component. Its crUpdateRequested request is
            // forwarded as the behaviour's GetDataForControl, with the request's arg as
            // RenderingMode, and the event handler then answers it from the provider.
            List<CurveRenderingManager> curves = sdc.SelectNodes("/sdc/items/*/CurveRenderer").Cast<XmlNode>().Select(node =>
                new CurveRenderingManager("test", new SDCComponentConfiguration(node), "en", "", "", false, null, new Logger(), null)).ToList();
            foreach (CurveRenderingManager curve in curves)
            {
                CurveRenderingManager component = curve;
                component.SdcEvent += (type, id, pars) => type == "crUpdateRequested" ? Call("GetDataForControl", new Dictionary<string, object> { { "RenderingMode", pars["arg"] } }) : null;
                component.Start();
            }
            // Polls at most 100 times, 100 ms apart (about 10 s), and stops as soon as every
            // control has a Curve. The components are stopped before the assertions.
            for (int i = 0; i < 100 && curves.Any(c => ((BTCurveRendering)c.TheControl).Curve == null); i++)
                Thread.Sleep(100);
            curves.ForEach(c => c.Stop());

            BTCurveRendering[] controls = curves.Select(c => (BTCurveRendering)c.TheControl).ToArray();
            Assert.Equal(new[] { "IT", "IG", "IDn" }, controls.Select(c => c.CurveName));
            Assert.Equal(new[] { 20.0, 0.4, 0.05 }, controls.Select(c => c.Nominal));
            // The first row's Current is 1.1 times the nominal: 1.1 × 20.0 = 22.0.
            Assert.Equal(1.1 * 20.0, (double)controls[0].Curve.Rows[0]["Current"]);
        }

        [Fact]
        public void UpdatesTheFirmwareOfAnAdmittedDeviceOnly()
        {
            // The device starts at firmware "1.5", while the description file written below offers
            // "2.0".
            SimulatedDevice.Current = new SimulatedDevice { FirmwareVersion = "1.5" };
            string appData = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(appData, "maps"));
            File.WriteAllText(Path.Combine(appData, "maps", "DeviceDescription.xml"), "<device><firmware version='2.0'/></device>");
            // Each call sends one hardware id in id_hwmanagedparam. ConfFilePath "maps" is
            // resolved against the folder that holds DeviceDescription.xml.
            Func<int, object> update = idHw => Call("UpdateFirmwareWorkingMode", new Dictionary<string, object>
            {
                { "Logger", new Logger() }, { "MyDocumentsFolder", appData }, { "AppDataFolder", appData }, { "Brand", "CalraVia" },
                { "Language", "en" }, { "ConfFilePath", "maps" }, { "id_hwmanagedparam", new List<int> { idHw } }, { "ComPortNumber", 1 }
            });

            // Id 7 is refused: the call returns false and the firmware stays "1.5". Only the
            // device's own ObjectCode gets the update to "2.0", and the first event raised overall
            // is closeSession.
            Assert.Equal(false, update(7));
            Assert.Equal("1.5", SimulatedDevice.Current.FirmwareVersion);
            Assert.Equal(true, update(SimulatedDevice.Current.ObjectCode));
            Assert.Equal("2.0", SimulatedDevice.Current.FirmwareVersion);
            Assert.Equal("closeSession", _events.First().Key);
        }
    
        [Fact]
        public void DownloadWritesTheScreenValuesToTheDeviceAndUploadReadsThemBack()
        {
            Screen();
            // The 250 expected on the device is the value the handler returns for
            // RetrieveWritableParameters.
            Call("Download");
            Assert.Equal(250, SimulatedDevice.Current.Read(1, 1, 2, 2));

            SimulatedDevice.Current.Write(1, 1, 2, 2, 300);
            // Counting the host's events first lets Skip(updates).Single() require exactly one new
            // event from Upload, whose Pars tree must hold TripDelay 300.
            int updates = _host.Events.Count;
            Call("Upload");
            Assert.Equal(300, ((CalraVia.Core.ParametersManagement.ParametersTree)_host.Events.Skip(updates).Single().Value["Pars"])
                .Categories.SelectMany(c => c.Parameters).Single(p => p.Description == "TripDelay").Value);
        }

        [Fact]
        public void DeviceErrorsStopTheCurvesOrCloseTheApplication()
        {
            // A curve error with ErrorCode 1 must first raise stopMonitoring, StopPolling and
            // ShowMessage, in that order. Afterwards GetDataForControl still answers OK but with a
            // null value.
            Call("ErrorInCurve", new Dictionary<string, object> { { "Exception", new BTException("modbus.error.MakeCurveIt.1") { ErrorCode = 1 } } });
            Assert.Equal(new[] { "stopMonitoring", "StopPolling", "ShowMessage" }, _events.Take(3).Select(e => e.Key));
            Assert.Null(Call("GetDataForControl", new Dictionary<string, object> { { "RenderingMode", 0 } }));

            // A wrong password makes the ModbusHost constructor throw; passing that exception to
            // ExceptionRaised must end with CloseApplication as the last event.
            BTException wrongPassword = Assert.Throws<BTException>(() => new ModbusHost(password: "guess"));
            Call("ExceptionRaised", new Dictionary<string, object> { { "Exception", wrongPassword } });
            Assert.Equal("CloseApplication", _events.Last().Key);
        }
    }
}
