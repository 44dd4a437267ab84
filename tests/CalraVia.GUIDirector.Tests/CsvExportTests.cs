using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml;
using calravia.GUIMaster;
using CalraVia.Core.Misc;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.SDCCore;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.SDC;
using CalraVia.SpecificBehaviorManager;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The CSV export after the device's parameters were read ("connect" of DeviceOperationRun): the screen that
    /// AppController.PcsChangeDevice makes of them, in the sdc pane that GUIMasterManager.CreateSdcModule would make,
    /// here made without its WPF control as in the SDC tests; then the export from the controller, its dialog answered.
    /// </summary>
    static class CsvExportRun
    {
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;

        internal static string Export(AppController controller, DeviceAttributes device)
        {
            List<object> trees = ((EntitiesBasedOperationInfo)ProtocolHelperMultiConfigurator.GetInstance().MultiDeviceInfo.DeviceInfos[0].Operations[0]).Entities[0].Infos;
            object screen;
            ((SpecificBehavior)typeof(AppController).GetField("_currentSpecificBehavior", Any).GetValue(controller)).IncomingCallHandler("convertParameterTreeToGMData",
                new Dictionary<string, object> { { "readablePars", trees[0] }, { "writeablePars", trees[1] }, { "curvesPresence", trees[2] }, { "language", "en" }, { "disabledfrw", 0 } }, out screen);
            ((GUIMasterData)screen).Save(device.DeviceFolder, device.SdcXmlFileName);
            MakeSdcPane(controller, device);
            // what PcsChangeDevice does next: the values read handed to the pane's components
            typeof(AppController).GetMethod("CallUpdateValuesOnSdc", Any).Invoke(controller, new object[] { ((ParametersTree)trees[0]).ToKeyParametersHashtable(), ConvertionParameterTypes.ParRead });
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".csv");
            PlantJobsRun.Answer(file, controller.ExportCsv);
            return "csv " + File.ReadAllText(file);
        }

        /// <summary>The device's sdc pane, as GUIMasterManager.CreateSdcModule makes it from the device's SDC XML, without its WPF control, with its components made
        /// (the pane's WPF layout after them fails here).</summary>
        internal static void MakeSdcPane(AppController controller, DeviceAttributes device)
        {
            var sdc = new XmlDocument();
            sdc.Load(Path.Combine(device.DeviceFolder, device.SdcXmlFileName));
            // SDC takes the components from the program's folder, which here is not the test host's
            foreach (XmlNode path in sdc.SelectNodes("//component/path"))
                path.InnerText = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.InnerText);
            var pane = (SDCManager)FormatterServices.GetUninitializedObject(typeof(SDCManager));
            pane.GMCKey = "sdc";
            foreach (var field in new Dictionary<string, object> { { "_applicationName", "test" }, { "_langCode", "en" }, { "_basePath", device.DeviceFolder },
                { "_workingFolder", device.DeviceFolder }, { "_myLogger", new CalraVia.Core.Logging.Logger() }, { "_ridGenerator", new IDGenerator() }, { "_stepManager", Make("StepManager", sdc) }, { "_componentManager", Make("SDCComponentManager", sdc) } })
                typeof(SDCManager).GetField(field.Key, Any).SetValue(pane, field.Value);
            typeof(SDCManager).GetMethod("AssignEventHandlerToStepManager", Any).Invoke(pane, null);
            typeof(SDCManager).GetMethod("AssignEventHandlerToComponentManager", Any).Invoke(pane, null);
            var guiMaster = new GUIMasterManager(new BTThemeParser(), AppParamsHelper.GetAppAttributes(), false, true, AppAttributes.ApplicationType,
                AppAttributes.VisualMode, null, AppFolderManager.AppDataFolder, "GUIMaster.xml", new Dictionary<string, object>(), false);
            object components = typeof(GUIMasterManager).GetField("_componentManager", Any).GetValue(guiMaster);
            components.GetType().GetMethod("Add", Any).Invoke(components, new[] { pane,
                Activator.CreateInstance(typeof(GUIMasterManager).Assembly.GetType("CalraVia.GUIMaster.Model.GUIMasterControlModel"), Any, null, new object[] { "sdc", null }, null) });
            typeof(AppController).GetField("_guiMasterModule", Any).SetValue(controller, guiMaster);
            guiMaster.CallGMCMethod("sdc", "InitComponents", null);
        }

        static object Make(string manager, XmlDocument sdc)
        {
            return Activator.CreateInstance(typeof(SDCManager).Assembly.GetType("CalraVia.SDC.Manager." + manager), Any, null, new object[] { sdc }, null);
        }
    }

    public class CsvExportTests
    {
        [Fact]
        public void ParametersReadFromTheDeviceAreExportedToTheCsvFileChosen()
        {
            List<string> lines = DeviceOperationRun.Run("connect", "csv");

            Assert.Equal(new[] { "connect True OK 1", "csv Measures;Current;0\nMeasures;Voltage;400\nMeasures;Tripped;0\n" }, lines);
        }
    }
}
