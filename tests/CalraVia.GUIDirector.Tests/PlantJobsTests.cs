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
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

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

        private string _folder;

        public Dictionary<string, string> Start(string job)
        {
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product.MultiDevice.dll"));
            AppHelper.InitApplication();
            string data = AppFolderManager.AppDataFolder;
            _folder = Path.Combine(Path.GetTempPath(), "jobs" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_folder);
            File.WriteAllText(Path.Combine(data, "GUIMaster.xml"), "<guiMaster><components/></guiMaster>");
            Localize.InitResManager();
            DeviceAttributes attributes = AppAttributes.GetDeviceAttribute("2001_2_1");
            Directory.CreateDirectory(attributes.DefaultProjectFolder);
            File.Copy(MakePrj("2001", "Default"), attributes.DefaultProjectFullPath, true);

            var guiMaster = new GUIMasterManager(new BTThemeParser(), AppParamsHelper.GetAppAttributes(), false, true, AppAttributes.ApplicationType,
                AppAttributes.VisualMode, null, data, "GUIMaster.xml", new Dictionary<string, object>(), false);
            Assembly module = typeof(GUIMasterManager).Assembly;
            var form = (WPFMainForm)FormatterServices.GetUninitializedObject(typeof(WPFMainForm));
            var docking = FormatterServices.GetUninitializedObject(typeof(WpfDockingControl));
            foreach (string field in new[] { "_panes", "_blinkingEnabled" })
            {
                FieldInfo info = typeof(WpfDockingControl).GetField(field, Any);
                info.SetValue(docking, Activator.CreateInstance(info.FieldType));
            }
            typeof(WPFMainForm).GetField("_wpfDockingControl", Any).SetValue(form, docking);
            Type helper = module.GetType("calravia.GUIMaster.Utilities.AppHelper");
            helper.GetProperty("AppMainForm", Any).SetValue(null, form);
            object statusBar = Activator.CreateInstance(module.GetType("calravia.GUIMaster.Managers.StatusBarManager"), Any, null, new object[] { form }, null);
            helper.GetProperty("Controller", Any).SetValue(null, module.GetType("calravia.GUIMaster.Managers.AppController").GetMethod("GetInstance", Any)
                .Invoke(null, new[] { form, statusBar, AppAttributes.VisualMode, null, typeof(GUIMasterManager).GetField("_componentManager", Any).GetValue(guiMaster) }));
            var creator = (ModuleCreator)FormatterServices.GetUninitializedObject(typeof(ModuleCreator));
            PlantDataFlowHelper flow = PlantDataFlowHelper.GetInstance();
            AppHelper.InitManagers(creator, guiMaster, flow, null);
            flow.NewPlant();

            var values = new Dictionary<string, string>();
            AppController controller = AppHelper.Controller;
            switch (job)
            {
                case "devices":
                    Device first = NewDevice(), second = NewDevice();
                    values["added"] = controller.AddDevice(first, null, AddDeviceMode.DragDrop, false) + " " + Name(flow, first.Guid);
                    values["imported"] = controller.AddDevice(second, MakePrj("2001", "Hall"), AddDeviceMode.Import, false) + " " + Name(flow, second.Guid);
                    controller.SetProjectName(first.Guid, "Kitchen", true);
                    values["renamed"] = Name(flow, first.Guid) + " " + flow.IsPlantModified();
                    DeviceDataFlowHelper copy = flow.CloneDataFlowHelper(second.Guid, Guid.NewGuid());
                    values["copied"] = Name(flow, copy.GetGuid());
                    flow.RemoveDevice(first.Guid);
                    values["left"] = flow.GetGuids().Count + " " + flow.GetDevices().Count;
                    break;
                case "plant":
                    Device device = NewDevice();
                    controller.AddDevice(device, MakePrj("2001", "Hall"), AddDeviceMode.Import, false);
                    string plantFile = Path.Combine(_folder, "plant.mhz");
                    bool cancel, no;
                    values["saved"] = Answer(plantFile, () => flow.SavePlant("plant", null, false, false, out cancel, out no)) + " " + flow.IsPlantModified();
                    controller.SetProjectName(device.Guid, "Renamed", true);
                    values["resaved"] = flow.SavePlant("plant", null, false, false, out cancel, out no).ToString();
                    flow.NewPlant();
                    values["new"] = flow.GetGuids().Count.ToString();
                    values["opened"] = Answer(plantFile, () => flow.OpenPlant(null, null, out cancel)) + " " + string.Join(",", flow.GetGuids().ConvertAll(g => Name(flow, g)));
                    values["protected"] = Throws(() => BTUtil.UnzipAll(plantFile, "wrong", Path.Combine(_folder, "out")));
                    break;
                case "project":
                    string prj = MakePrj("2001", "Hall"), saved = Path.Combine(_folder, "saved.prj");
                    Device single = NewDevice();
                    controller.AddDevice(single, prj, AddDeviceMode.Import, false);
                    flow.SetCurrentGuid(single.Guid);
                    values["related"] = ProjectFileHelper.IsPrjFileRelatedToDevice(prj, AppAttributes.GetDeviceAttribute("2001_2_1")) + " "
                        + ProjectFileHelper.IsPrjFileRelatedToDevice(MakePrj("3001", "Other"), AppAttributes.GetDeviceAttribute("2001_2_1"));
                    values["refused"] = controller.AddDevice(NewDevice(), Path.Combine(_folder, "missing.prj"), AddDeviceMode.Import, false).ToString();
                    flow.SetProjectName(single.Guid, "Saved");
                    Answer(saved, () => flow.SaveProject(null, single.Guid, false, true));
                    values["saved"] = flow.IsCurrentProjectSaved() + " " + flow.IsCurrentProjectModified();
                    Device reopened = NewDevice();
                    controller.AddDevice(reopened, saved, AddDeviceMode.Import, false);
                    values["reopened"] = Name(flow, reopened.Guid);
                    break;
            }
            return values;
        }

        private static Device NewDevice()
        {
            return new Device(new CyneVex.CatalogueDeviceMC { Code = "2001", IdItem = 2001 }) { PlantGuid = Guid.NewGuid() };
        }

        private static string Name(PlantDataFlowHelper flow, Guid guid)
        {
            string name;
            flow.GetDeviceDataFlowHelper(guid).GetProjectName(out name);
            return name;
        }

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
            string source = Path.Combine(_folder, Guid.NewGuid().ToString("N")), extras = source + "x";
            Directory.CreateDirectory(Path.Combine(source, "0"));
            Directory.CreateDirectory(extras);
            File.WriteAllText(Path.Combine(source, "0", "project.xml"),
                "<configurator><device>" + deviceType + "</device><setup><projectName>" + projectName + "</projectName></setup></configurator>");
            ExtraFileManager.BuildExtraFile(Path.Combine(source, "0"), extras, AppAttributes.ExtraPassword, "0");
            string prj = source + ".prj";
            BTUtil.Zip(prj, AppAttributes.ProjectPassword, extras, "*.*");
            return prj;
        }

        /// <summary>Answers the next file dialog with the file given, as the user picks it and presses the dialog's button.</summary>
        private static T Answer<T>(string fileName, Func<T> job)
        {
            var timer = new Timer { Interval = 200 };
            timer.Tick += (sender, e) =>
            {
                foreach (Form open in Application.OpenForms)
                {
                    var dialog = open.GetType().GetField("owner", Any)?.GetValue(open) as FileDialog;
                    if (dialog == null)
                        continue;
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
                timer.Dispose();
            }
        }

        private static bool Answer(string fileName, Action job)
        {
            return Answer(fileName, () => { job(); return true; });
        }
    }

    public class PlantJobsTests
    {
        [Fact]
        public void DevicesAreAddedImportedRenamedCopiedAndRemoved()
        {
            Dictionary<string, string> values = PlantJobsRun.Run("devices");

            Assert.Equal("True Default", values["added"]);
            Assert.Equal("True Hall", values["imported"]);
            Assert.Equal("Kitchen True", values["renamed"]);
            Assert.Equal("Hall", values["copied"]);
            Assert.Equal("2 1", values["left"]);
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
        }

        [Fact]
        public void ProjectIsOpenedSavedAsAndAProjectOfAnotherDeviceIsRefused()
        {
            Dictionary<string, string> values = PlantJobsRun.Run("project");

            Assert.Equal("True False", values["related"]);
            Assert.Equal("False", values["refused"]);
            Assert.Equal("True False", values["saved"]);
            Assert.Equal("Saved", values["reopened"]);
        }
    }
}
