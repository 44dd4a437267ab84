using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using calravia.GUIMaster;
using CalraVia.GUI.MenuManager;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Reflection;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Starts a product and builds its AppController as AppHelper.InitManagers does, over a main window that stands
    /// without its WPF controls (Mono has no WPF), in an application domain of its own; the stand-in message box
    /// writes what it shows to the error output, which the run keeps.
    /// </summary>
    public class ControllerRun : MarshalByRefObject
    {
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        public static Dictionary<string, string> Run(string product, string action)
        {
            AppDomain domain = AppDomain.CreateDomain(product, null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                return ((ControllerRun)domain.CreateInstanceAndUnwrap(typeof(ControllerRun).Assembly.FullName, typeof(ControllerRun).FullName)).Start(product, action);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        public Dictionary<string, string> Start(string product, string action)
        {
            var messages = new StringWriter();
            Console.SetError(TextWriter.Synchronized(messages));
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product." + product + ".dll"));
            AppHelper.InitApplication();
            LogHelper.ActivateLogs(1);
            Localize.InitResManager();
            string data = AppFolderManager.AppDataFolder;
            File.WriteAllText(Path.Combine(data, "GUIMaster.xml"), "<guiMaster><components/></guiMaster>");
            var guiMaster = new GUIMasterManager(new BTThemeParser(), AppParamsHelper.GetAppAttributes(), false, true, AppAttributes.ApplicationType,
                AppAttributes.VisualMode, null, data, "GUIMaster.xml", new Dictionary<string, object>(), false);
            Assembly module = typeof(GUIMasterManager).Assembly;
            var form = (WPFMainForm)FormatterServices.GetUninitializedObject(typeof(WPFMainForm));
            typeof(WPFMainForm).GetField("_menuManager", Any).SetValue(form, BTMenuManager.GetInstance("en", new List<CultureInfo>(), new List<ViewItem>(), new List<GroupItem>()));
            Type helper = module.GetType("calravia.GUIMaster.Utilities.AppHelper");
            helper.GetProperty("AppMainForm", Any).SetValue(null, form);
            object statusBar = Activator.CreateInstance(module.GetType("calravia.GUIMaster.Managers.StatusBarManager"), Any, null, new object[] { form }, null);
            helper.GetProperty("Controller", Any).SetValue(null, module.GetType("calravia.GUIMaster.Managers.AppController").GetMethod("GetInstance", Any)
                .Invoke(null, new[] { form, statusBar, AppAttributes.VisualMode, null, typeof(GUIMasterManager).GetField("_componentManager", Any).GetValue(guiMaster) }));
            AppHelper.InitManagers((ModuleCreator)FormatterServices.GetUninitializedObject(typeof(ModuleCreator)), guiMaster, PlantDataFlowHelper.GetInstance(), null);

            var values = new Dictionary<string, string>();
            if (action == "plugin")
                RaisePlugInEvents(values);
            else
                CheckUpdates(action, values);
            values["messages"] = messages.ToString();
            var enabled = (Dictionary<string, bool>)typeof(BTMenuManager).GetField("_enabled", Any).GetValue(typeof(WPFMainForm).GetField("_menuManager", Any).GetValue(form));
            foreach (string key in new[] { "checkUpdates", "upload" })
                values[key] = enabled.ContainsKey(key) ? enabled[key].ToString() : "";
            return values;
        }

        // The server stand-in serves check.xml and the set-up file at the address that appParams.xml gives.
        private static void CheckUpdates(string action, Dictionary<string, string> values)
        {
            string folder = Path.Combine(Path.GetTempPath(), "updates" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "check.xml"), "<lastVersion><version>" + (action == "none" ? "1.0.0" : "9.1.2") + "</version><file>setup-9.1.2.zip</file></lastVersion>");
            File.WriteAllText(Path.Combine(folder, "setup-9.1.2.zip"), "set-up");
            string downloaded = Path.Combine(AppFolderManager.MyDocumentsFolder, "setup-9.1.2.zip");
            File.Delete(downloaded);
            IniHelper.SetShowUpdatesOnStartup(action != "dontAskAgain");
            var finished = new AutoResetEvent(false);
            typeof(CalraVia.UpdateChecker.HttpUpdateChecker).GetEvent("CheckUpdatesProcessFinished").AddEventHandler(
                typeof(AppController).GetField("_updateChecker", Any).GetValue(AppHelper.Controller), new EventHandler((s, e) => finished.Set()));
            using (action == "unreachable" ? null : new UpdateServer.UpdateServer(AppAttributes.UpdateServerPath, folder))
            {
                AppHelper.Controller.ExecuteUpdateCheck(action == "startup" || action == "dontAskAgain");
                values["finished"] = finished.WaitOne(action == "dontAskAgain" ? 2000 : 10000).ToString();
                Thread.Sleep(200);
            }
            values["downloaded"] = File.Exists(downloaded) ? File.ReadAllText(downloaded) : "";
            values["showOnStartup"] = IniHelper.GetShowUpdatesOnStartup().ToString();
            Directory.Delete(folder, true);
        }

        // The events that the Modbus plug-in (part 025) raises, each through its own raising method.
        private static void RaisePlugInEvents(Dictionary<string, string> values)
        {
            string logFolder = AppFolderManager.GetFolder(FolderTypes.LogFolder);
            foreach (string file in Directory.GetFiles(logFolder))
                File.Delete(file);
            object plugIn = SpecificBehaviorsManager.GetInstance().GetFirstSpecificBehavior();
            Action<string, object[]> raise = (name, args) => plugIn.GetType().GetMethod(name, Any).Invoke(plugIn, args);
            raise("RaiseSetInitLibrary", new object[] { 3 });
            raise("RaiseEnableMenuItemsEvent", new object[] { new List<string> { "upload" }, false });
            raise("RaiseShowMenuItemsEvent", new object[] { new List<string> { "upload" }, true });
            raise("RaiseStartProgressBarWaitEvent", null);
            raise("RaiseStopProgressBarWaitEvent", null);
            raise("RaiseStopPollingEvent", null);
            raise("RaiseStopUpdatedOnSdc", null);
            values["initLibrary"] = AppAttributes.InitLibrary.ToString();
            values["log"] = string.Join("\n", Directory.GetFiles(logFolder).Select(File.ReadAllText));
        }
    }

    public class UpdateAndPlugInTests
    {
        [Fact]
        public void UpdateCheckDownloadsANewerVersionFindsNoneOrKeepsDontAskAgain()
        {
            Dictionary<string, string> newer = ControllerRun.Run("MonoDevice", "startup");
            Dictionary<string, string> none = ControllerRun.Run("MonoDevice", "none");
            Dictionary<string, string> notAsked = ControllerRun.Run("MonoDevice", "dontAskAgain");

            Assert.Equal(new[] { "True", "set-up", "True", "True" }, new[] { newer["finished"], newer["downloaded"], newer["showOnStartup"], newer["checkUpdates"] });
            Assert.Contains("The version 9.1.2 of Modbus_Configurator is available. Download it?", newer["messages"]);
            Assert.Contains("[ ] Don't ask again", newer["messages"]);
            Assert.Equal(new[] { "True", "" }, new[] { none["finished"], none["downloaded"] });
            Assert.Contains("No newer version", none["messages"]);
            Assert.Equal(new[] { "False", "", "False" }, new[] { notAsked["finished"], notAsked["downloaded"], notAsked["showOnStartup"] });
        }

        [Fact]
        public void UnreachableUpdateServerIsReportedAndTheProgramGoesOn()
        {
            Dictionary<string, string> values = ControllerRun.Run("MonoDevice", "unreachable");

            Assert.Equal(new[] { "True", "True" }, new[] { values["finished"], values["checkUpdates"] });
            Assert.Contains("The update server could not be reached.", values["messages"]);
        }

        // LockGui, UnlockGui and SetSelectedTabOnMenu reach WPF (cursors, the ribbon), closeSession the protocol manager: not here
        [Fact]
        public void EachEventOfThePlugInReachesTheControllersHandler()
        {
            Dictionary<string, string> values = ControllerRun.Run("MonoDevice", "plugin");

            Assert.Equal(new[] { "3", "False" }, new[] { values["initLibrary"], values["upload"] });
            foreach (string key in new[] { "setInitLibrary", "enableMenuItems", "showMenuItems", "StartProgressBarWait", "StopProgressBarWait", "StopPolling", "StopUpdatedOnSdc" })
                Assert.Contains(key + " event raised by", values["log"]);
            Assert.DoesNotContain("unable to manage the event", values["log"]);
        }
    }
}
