/*
 * A product is started in its own application domain and its GUIMaster controller is built over a
 * main window created without its constructor, which holds only a menu manager; one action is then
 * run and its results are returned as strings. Start redirects the error output into a
 * StringWriter, runs the program's start steps, installs the shipped data, wires GUIMaster's own
 * AppHelper through reflection and calls InitManagers. The action either raises the plug-in's
 * events, reads language packs, opens a new project and optionally changes language, or runs an
 * update check against a local server. The captured messages and the menu's enabled states for
 * "checkUpdates" and "upload" are added last.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text.RegularExpressions;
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
        /// <summary>
        /// Members of any visibility, whether instance or static, as in ProductStart.
        /// </summary>
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        /// <summary>
        /// The domain is unloaded in the finally block even when Start throws.
        /// </summary>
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
            // The Synchronized wrapper lets writes from any thread, such as the update check's
            // callbacks, go through one lock into the same buffer.
            Console.SetError(TextWriter.Synchronized(messages));
            AppHelper.PrepareApplication(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product." + product + ".dll"));
            AppHelper.InitApplication();
            // Logging is switched on so that the plug-in's events are written to the log folder
            // that RaisePlugInEvents reads.
            LogHelper.ActivateLogs(1);
            Localize.InitResManager();
            // The data is installed before the controller exists, so the default project and
            // databases are in place when it reads them.
            ProductStart.InstallShippedData(product);
            string data = AppFolderManager.AppDataFolder;
            var guiMaster = new GUIMasterManager(new BTThemeParser(), AppParamsHelper.GetAppAttributes(), false, true, AppAttributes.ApplicationType,
                AppAttributes.VisualMode, null, data, PlantJobsRun.NoPanes(), new Dictionary<string, object>(), false);
            Assembly module = typeof(GUIMasterManager).Assembly;
            // No constructor runs, so the form has no WPF controls; only its _menuManager is set,
            // and its _enabled dictionary is read at the end.
            var form = (WPFMainForm)FormatterServices.GetUninitializedObject(typeof(WPFMainForm));
            typeof(WPFMainForm).GetField("_menuManager", Any).SetValue(form, BTMenuManager.GetInstance("en", new List<CultureInfo>(), new List<ViewItem>(), new List<GroupItem>()));
            // These are GUIMaster's own AppHelper and AppController in calravia.GUIMaster, reached
            // by type name and not the ones in GUIDirector.
            Type helper = module.GetType("calravia.GUIMaster.Utilities.AppHelper");
            helper.GetProperty("AppMainForm", Any).SetValue(null, form);
            // The status bar manager is built through a constructor of any visibility that takes
            // the form.
            object statusBar = Activator.CreateInstance(module.GetType("calravia.GUIMaster.Managers.StatusBarManager"), Any, null, new object[] { form }, null);
            // The controller receives the form, the status bar, the visual mode, null and the
            // component manager taken from the GUIMasterManager built above.
            helper.GetProperty("Controller", Any).SetValue(null, module.GetType("calravia.GUIMaster.Managers.AppController").GetMethod("GetInstance", Any)
                .Invoke(null, new[] { form, statusBar, AppAttributes.VisualMode, null, typeof(GUIMasterManager).GetField("_componentManager", Any).GetValue(guiMaster) }));
            // InitManagers gets a creator made without its constructor, so only the managers it
            // builds itself are set.
            AppHelper.InitManagers((ModuleCreator)FormatterServices.GetUninitializedObject(typeof(ModuleCreator)), guiMaster, PlantDataFlowHelper.GetInstance(), null);

            var values = new Dictionary<string, string>();
            // Any other action goes to CheckUpdates, which reads "startup", "none", "dontAskAgain"
            // and "unreachable".
            if (action == "plugin")
                RaisePlugInEvents(values);
            else if (action == "language")
                ReadLanguagePacks(values);
            else if (action == "newProject" || action == "changeLanguage")
            {
                // the ribbon's "new" on a mono-device product after the start's first step: the device's default project, which its set-up placed;
                // the question whether to save the project that is not saved is answered No
                typeof(AppController).GetMethod("InitMonoConfigApplicationCommon", Any).Invoke(AppHelper.Controller, null);
                // The answer is armed before NewProject, so the save question's caption is stored
                // under "box" by the time the project is read.
                AnswerBox(values, System.Windows.Forms.DialogResult.No);
                AppHelper.Controller.NewProject();
                PlantDataFlowHelper flow = PlantDataFlowHelper.GetInstance();
                // The entry holds the box's caption, the root element of the new project's XML and
                // whether the project counts as saved.
                values["project"] = values["box"] + " " + flow.CurrentDeviceDataFlowHelper.GetProjectXml().DocumentElement.OuterXml + " " + flow.IsCurrentProjectSaved();
                if (action == "changeLanguage") // then the menu's language change on the project open
                {
                    // The first caption is dropped so that only a box shown during the language
                    // change would put "box" back.
                    values.Remove("box");
                    ProductStart.ChangeLanguageThereAndBack(values);
                }
            }
            else
                CheckUpdates(action, values);
            // The messages are read after the action, so they include everything written while it
            // ran.
            values["messages"] = messages.ToString();
            var enabled = (Dictionary<string, bool>)typeof(BTMenuManager).GetField("_enabled", Any).GetValue(typeof(WPFMainForm).GetField("_menuManager", Any).GetValue(form));
            foreach (string key in new[] { "checkUpdates", "upload" })
                values[key] = enabled.ContainsKey(key) ? enabled[key].ToString() : "";
            return values;
        }

        // The server stand-in serves check.xml and the set-up file at the address that appParams.xml gives.
        private static void CheckUpdates(string action, Dictionary<string, string> values)
        {
            // A fresh folder per run keeps the served files of separate runs apart.
            string folder = Path.Combine(Path.GetTempPath(), "updates" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            // "none" serves 1.0.0, which leads to the "No newer version" message; every other
            // action serves 9.1.2.
            File.WriteAllText(Path.Combine(folder, "check.xml"), "<lastVersion><version>" + (action == "none" ? "1.0.0" : "9.1.2") + "</version><file>setup-9.1.2.zip</file></lastVersion>");
            File.WriteAllText(Path.Combine(folder, "setup-9.1.2.zip"), "set-up");
            string downloaded = Path.Combine(AppFolderManager.MyDocumentsFolder, "setup-9.1.2.zip");
            // The download target is cleared first, so its presence afterwards shows a download
            // made in this run.
            File.Delete(downloaded);
            // "dontAskAgain" turns off the startup prompt in the ini before the check runs.
            IniHelper.SetShowUpdatesOnStartup(action != "dontAskAgain");
            var finished = new AutoResetEvent(false);
            var checker = (CalraVia.UpdateChecker.HttpUpdateChecker)typeof(AppController).GetField("_updateChecker", Any).GetValue(AppHelper.Controller);
            checker.CheckUpdatesProcessFinished += (s, e) => finished.Set();
            // the boxes with a check or a link are WPF windows, which Mono lacks: the user answers OK in their place, the check left as it is
            checker.UserMessageWithCheckRequested -= (CalraVia.UpdateChecker.UserMessageWithCheckRequestedEventHandler)Delegate.CreateDelegate(
                typeof(CalraVia.UpdateChecker.UserMessageWithCheckRequestedEventHandler), AppHelper.Controller, "_updateChecker_UserMessageWithCheckRequested");
            // The replacement writes "name: message [ ] check text" to the error output, answers
            // OK and leaves the check unset.
            checker.UserMessageWithCheckRequested += (string name, CalraVia.UpdateChecker.MessageCode code, string msg, CalraVia.UpdateChecker.MsgBoxButtons buttons,
                CalraVia.UpdateChecker.MsgBoxIcon icon, string checkText, out bool isChecked) =>
            {
                Console.Error.WriteLine(name + ": " + msg + " [ ] " + checkText);
                isChecked = false;
                return CalraVia.UpdateChecker.MsgBoxResult.Ok;
            };
            checker.UserMessageWithHyperlinkRequested -= (CalraVia.UpdateChecker.UserMessageWithHyperlinkRequestedEventHandler)Delegate.CreateDelegate(
                typeof(CalraVia.UpdateChecker.UserMessageWithHyperlinkRequestedEventHandler), AppHelper.Controller, "_updateChecker_UserMessageWithHyperlinkRequested");
            checker.UserMessageWithHyperlinkRequested += (code, close, caption, before, linkText, link, after, buttons, icon) => CalraVia.UpdateChecker.MsgBoxResult.Ok;
            // A using block with null is allowed; for "unreachable" no server runs, so the check
            // fails and reports the server as unreachable.
            using (action == "unreachable" ? null : new UpdateServer.UpdateServer(AppAttributes.UpdateServerPath, folder))
            {
                // "startup" and "dontAskAgain" run the check as at start-up; the other actions run
                // it as a menu command.
                AppHelper.Controller.ExecuteUpdateCheck(action == "startup" || action == "dontAskAgain");
                // With "dontAskAgain" the check is expected not to finish, so the wait is cut to 2
                // seconds and yields False; otherwise the wait lasts up to 10 seconds. The server
                // is disposed only after the wait.
                values["finished"] = finished.WaitOne(action == "dontAskAgain" ? 2000 : 10000).ToString();
            }
            // The file holds "set-up" only when the newer version was downloaded.
            values["downloaded"] = File.Exists(downloaded) ? File.ReadAllText(downloaded) : "";
            values["showOnStartup"] = IniHelper.GetShowUpdatesOnStartup().ToString();
            Directory.Delete(folder, true);
        }

        // The language packs of the panel read from the localisation database that the product's set-up makes, which the program's
        // start (AppHelper.InitManagers) connects with the name and password that appParams.xml gives.
        private static void ReadLanguagePacks(Dictionary<string, string> values)
        {
            LocalizerDbManager localizer = LocalizerDbManager.GetInstance();
            DeviceAttributes device = AppAttributes.GetDeviceAttribute("2001_2_1");
            values["languages"] = string.Join(",", localizer.GetPossibleLangsForDevice(device).Select(l => l.Code));
            values["packages"] = string.Join(",", localizer.GetPackagesByLanguage(device, "it").Select(p => p.IdPackage));
            values["monoLanguage"] = localizer.AskIsDeviceMonoLang(device) + " " + localizer.GetMonoLanguageDefaultPackage(device, "en").IdPackage;
            // With the shipped data this gives "30 1 -1": the package of group 1, the group of
            // package 30 and, for group 3, -1.
            values["packageId"] = localizer.GetLanguagePackageIdByGl(device, 1) + " " + localizer.GetLangPackGlByIdPackage(30) + " " + localizer.GetLanguagePackageIdByGl(device, 3);
            // The package's Unicode ranges become one regular-expression character class.
            values["regExpr"] = LocalizerDbManager.ConvertUniRangesToRegExpr(localizer.GetUnicodeSetByPackageId(30).UnicodeRanges);
            values["files"] = string.Join(",", localizer.GetFilesByIdPackage(30).Select(f => f.FileName)) + " " + localizer.GetPossibleLangsByPackage(30).Count;

            // the sdc's changeLocalizationEvent on a device of the plant: the package's file goes to the device's exchange folder
            PlantDataFlowHelper flow = PlantDataFlowHelper.GetInstance();
            // A new plant with one device whose helper is made current, so that ChangeLocalization
            // acts on that device.
            flow.NewPlant();
            Guid guid = Guid.NewGuid();
            flow.CreateDeviceDataFlowHelper(guid, "2001_2_1");
            flow.SetCurrentGuid(guid);
            // Only _multiProjectDataFlow is set on the creator, the one field that the
            // ChangeLocalization call is given.
            var creator = (ModuleCreator)FormatterServices.GetUninitializedObject(typeof(ModuleCreator));
            typeof(ModuleCreator).GetField("_multiProjectDataFlow", Any).SetValue(creator, flow);
            typeof(ModuleCreator).GetMethod("ChangeLocalization", Any).Invoke(creator, new object[] { 30 });
            // ChangeLocalization sets these attributes; Single throws unless exactly one regular
            // expression was stored.
            values["localization"] = string.Join(" ", AppAttributes.LanguageGroup, AppAttributes.LanguagePackageId, AppAttributes.LangGroupVV, AppAttributes.LangGroupRR,
                AppAttributes.LangGroupBB, AppAttributes.LanguageNum, AppAttributes.LocalizatorRegExps.Single());
            // The helper's private exchange folder is where the package's GL1.loc file is expected
            // to arrive.
            string exchange = (string)typeof(DeviceDataFlowHelper).GetField("_exchangeFolder", Any).GetValue(flow.CurrentDeviceDataFlowHelper);
            values["exchange"] = File.ReadAllText(Path.Combine(exchange, "GL1.loc"));
        }

        // Answers the next message box as the user would, keeping its caption.
        internal static void AnswerBox(Dictionary<string, string> values, System.Windows.Forms.DialogResult answer)
        {
            // A Windows Forms timer ticks through the thread's message loop, which a modal box
            // keeps running, so ticks still arrive while the code that shows the box waits.
            var timer = new System.Windows.Forms.Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // A tick that finds no modal form does nothing and waits for the next tick, 50 ms
                // later.
                var box = System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().FirstOrDefault(f => f.Modal);
                if (box == null) return;
                // The timer stops at the first box, so each call answers one box only.
                timer.Stop();
                values["box"] = box.Text;
                // Setting DialogResult on a modal form closes it and hands the answer to the code
                // that showed it.
                box.DialogResult = answer;
            };
            timer.Start();
        }

        // The events that the Modbus plug-in (part 025) raises, each through its own raising method.
        private static void RaisePlugInEvents(Dictionary<string, string> values)
        {
            string logFolder = AppFolderManager.GetFolder(FolderTypes.LogFolder);
            // The log folder is emptied so that the log read at the end holds only this run's
            // entries.
            foreach (string file in Directory.GetFiles(logFolder))
                File.Delete(file);
            // The product's first specific behaviour is the plug-in whose raising methods are
            // called below.
            object plugIn = SpecificBehaviorsManager.GetInstance().GetFirstSpecificBehavior();
            // The helper finds a method by name whatever its visibility and returns what it
            // returns, which is null for a void method.
            Func<string, object[], object> raise = (name, args) => plugIn.GetType().GetMethod(name, Any).Invoke(plugIn, args);
            // The value 3 is expected back later as AppAttributes.InitLibrary.
            raise("RaiseSetInitLibrary", new object[] { 3 });
            // "upload" is disabled, then shown; the test expects it to stay disabled.
            raise("RaiseEnableMenuItemsEvent", new object[] { new List<string> { "upload" }, false });
            raise("RaiseShowMenuItemsEvent", new object[] { new List<string> { "upload" }, true });
            raise("RaiseStartProgressBarWaitEvent", null);
            raise("RaiseStopProgressBarWaitEvent", null);
            raise("RaiseStopPollingEvent", null);
            raise("RaiseStopUpdatedOnSdc", null);
            raise("RaiseSetSelectedTabOnMenu", new object[] { "tools" });
            raise("LockGui", null);
            raise("UnlockGui", null);
            raise("CloseSession", null);
            // the plug-in's question (ShowMessage), answered No in its message box
            AnswerBox(values, System.Windows.Forms.DialogResult.No);
            // The entry joins the question's result with the box's caption, for example "False
            // Modbus_Configurator".
            values["answer"] = raise("RaiseAskQuestion", new object[] { "Keep the device's settings?", false, 4, 3 }) + " " + values["box"];
            raise("RaiseCloseApplication", null);
            values["initLibrary"] = AppAttributes.InitLibrary.ToString();
            // The contents of every log file are joined with newlines for the test's search.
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

            // The expected values are: finished, the downloaded file's text, startup prompt still
            // on and the update menu item enabled.
            Assert.Equal(new[] { "True", "set-up", "True", "True" }, new[] { newer["finished"], newer["downloaded"], newer["showOnStartup"], newer["checkUpdates"] });
            Assert.Contains("The version 9.1.2 of Modbus_Configurator is available. Download it?", newer["messages"]);
            Assert.Contains("[ ] Don't ask again", newer["messages"]);
            Assert.Equal(new[] { "True", "" }, new[] { none["finished"], none["downloaded"] });
            Assert.Contains("No newer version", none["messages"]);
            // With the startup prompt off, the check neither finishes within the wait nor
            // downloads anything, and the setting stays off.
            Assert.Equal(new[] { "False", "", "False" }, new[] { notAsked["finished"], notAsked["downloaded"], notAsked["showOnStartup"] });
        }

        [Fact]
        public void UnreachableUpdateServerIsReportedAndTheProgramGoesOn()
        {
            Dictionary<string, string> values = ControllerRun.Run("MonoDevice", "unreachable");

            // The check still finishes and the update menu item stays enabled after the failure.
            Assert.Equal(new[] { "True", "True" }, new[] { values["finished"], values["checkUpdates"] });
            Assert.Contains("The update server could not be reached.", values["messages"]);
        }

        [Fact]
        public void DeviceLanguagePacksAreReadFromTheLocalisationDatabase()
        {
            Dictionary<string, string> values = ControllerRun.Run("MultiDevice", "language");

            Assert.Equal("en,it", values["languages"]);
            Assert.Equal("30", values["packages"]);
            Assert.Equal("True 30", values["monoLanguage"]);
            Assert.Equal("30 1 -1", values["packageId"]);
            // Two Unicode ranges become a single character class.
            Assert.Equal(@"[\u0020-\u007E \u00A0-\u00FF]", values["regExpr"]);
            Assert.Equal("GL1.loc 2", values["files"]);
            Assert.Equal(@"GL1 30 1 0 0 2 [\u0020-\u007E \u00A0-\u00FF]", values["localization"]);
            Assert.Contains("<Loc />", values["exchange"]);
        }

        [Fact]
        public void EachEventOfThePlugInReachesTheControllersHandler()
        {
            Dictionary<string, string> values = ControllerRun.Run("MonoDevice", "plugin");

            Assert.Equal(new[] { "3", "False", "False Modbus_Configurator" }, new[] { values["initLibrary"], values["upload"], values["answer"] });
            // Each event name must appear in the log with the phrase that the handlers write.
            foreach (string key in new[] { "setInitLibrary", "enableMenuItems", "showMenuItems", "StartProgressBarWait", "StopProgressBarWait", "StopPolling", "StopUpdatedOnSdc",
                "SetSelectedTabOnMenu", "LockGui", "UnlockGui", "closeSession", "ShowMessage", "CloseApplication" })
                Assert.Contains(key + " event raised by", values["log"]);
            // these reach the handler and stop at WPF, which Mono lacks: the ribbon's tabs, the window's docking control
            // and cursor, the WPF Application that CloseApplication shuts down; the others run through
            Assert.Equal(new[] { "SetSelectedTabOnMenu", "LockGui", "UnlockGui", "CloseApplication" },
                Regex.Matches(values["log"], "unable to manage the event (\\w+)").Cast<Match>().Select(m => m.Groups[1].Value));
        }
    }
}
