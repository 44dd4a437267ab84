/*
 * Each test starts one product in a fresh application domain: Run creates the domain, builds a
 * ProductStart inside it, calls Start there and unloads the domain afterwards, so the static state
 * that the start sets up stays within that one run. Start prepares and initialises the
 * application, records the resulting attributes as strings, then runs the one action named by its
 * caller and returns everything in a string dictionary that crosses back to the test's domain.
 * InstallShippedData and MakeDatabase rebuild the data folder and its SQLite databases from files
 * beside the test assembly. Validate and ChangeLanguageThereAndBack drive the controller through
 * reflection on private members and poll for its asynchronous results. ControllerRun also calls
 * InstallShippedData and ChangeLanguageThereAndBack.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using CalraVia.Core;
using CalraVia.GUIDirector;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Reflection;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using calravia.GUIMaster;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Managers;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Runs the program's start (what Main and AppHelper.InitApplication do before the first window) for one
    /// product in its own application domain: the start keeps its state in static classes, as the program does.
    /// </summary>
    public class ProductStart : MarshalByRefObject
    {
        /// <summary>
        /// The new domain gets the current domain's set-up, so it finds the same assemblies and
        /// base directory; the finally block unloads it even when Start throws.
        /// </summary>
        public static Dictionary<string, string> Run(string product, string action)
        {
            AppDomain domain = AppDomain.CreateDomain(product, null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                // ProductStart derives from MarshalByRefObject, so this is a proxy and the Start
                // call below executes inside the new domain.
                var start = (ProductStart)domain.CreateInstanceAndUnwrap(typeof(ProductStart).Assembly.FullName, typeof(ProductStart).FullName);
                return start.Start(product, action);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        /// <summary>
        /// PrepareApplication must come before InitApplication. A null or unknown action matches no
        /// case, so only the start's own values come back.
        /// </summary>
        public Dictionary<string, string> Start(string product, string action)
        {
            var values = new Dictionary<string, string>();
            // For example, the product "MultiDevice" gives CalraVia.Product.MultiDevice.dll in the
            // base directory.
            string productDll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product." + product + ".dll");
            values["logLevel"] = AppHelper.PrepareApplication(productDll).ToString();
            AppHelper.InitApplication();
            // The enums are stored as their integer values so that the tests can compare them with
            // their own casts.
            values["type"] = ((int)AppAttributes.ApplicationType).ToString();
            values["visual"] = ((int)AppAttributes.VisualMode).ToString();
            values["db"] = AppAttributes.IsDbBasedApplication.ToString();
            values["language"] = AppAttributes.Language;
            // The start is expected to have placed appParams.xml in the temporary folder; only its
            // presence is recorded.
            values["appParams"] = File.Exists(Path.Combine(Path.GetTempPath(), "appParams.xml")).ToString();
            values["ini"] = File.ReadAllText(Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), "app.ini"));
            // True only when a logger exists and the log folder is also on disk.
            values["logger"] = (LogManager.MyLogger != null && Directory.Exists(AppFolderManager.GetFolder(FolderTypes.LogFolder))).ToString();
            switch (action)
            {
                case "sections":
                    ReadSections(values);
                    break;
                case "unhandled":
                    // The exception has a nested inner one, so the report can show the outer
                    // message, its type name and the inner message, which the test looks for.
                    LogHelper.LogNotHandledErrorInFile(new InvalidOperationException("outer", new ArgumentException("inner")));
                    values["report"] = File.ReadAllText(Path.Combine(AppFolderManager.GetFolder(FolderTypes.LogFolder), "NotHandledError.txt"));
                    break;
                case "language":
                    Localize.InitResManager();
                    // The text is read first in the start's language; TryInitResManager("it") then
                    // switches, and the entry joins its result, the language attribute after the
                    // switch and the same key's new text, for example "True it Nuovo impianto".
                    values["en"] = Localize.GetString("plantNotSaved");
                    values["it"] = Localize.TryInitResManager("it").ToString() + " " + AppAttributes.Language + " " + Localize.GetString("plantNotSaved");
                    break;
                case "validate":
                    Validate(values);
                    break;
                case "changeLanguage":
                    // a plant's device opened on its screen (DoConfigureDevice's environment), then the menu's language change
                    Validate(values);
                    // Validate adds exactly one device to a new plant, so index 0 is that device.
                    Guid device = PlantDataFlowHelper.GetInstance().GetDevices()[0].Guid;
                    // The device gets a data flow helper under the same device key that
                    // ReadSections reads attributes for.
                    PlantDataFlowHelper.GetInstance().CreateDeviceDataFlowHelper(device, "2001_2_1");
                    // SetEnvironment is private, so it is reached through reflection with the Any
                    // flags.
                    typeof(AppController).GetMethod("SetEnvironment", Any).Invoke(AppHelper.Controller, new object[] { device });
                    ChangeLanguageThereAndBack(values);
                    break;
                case "modules":
                    InstallShippedData(product);
                    Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("en"); // the system's language, that GUIMaster takes
                    ModuleCreator creator;
                    // GetUninitializedObject runs no constructor, so every field of the creator
                    // starts null and only the two methods invoked below set anything.
                    if (product == "NoDeviceDef")
                    {
                        // ModuleCreator's steps that need no WPF: the connection and GUIMaster, up to the main window's width that it sets
                        creator = (ModuleCreator)FormatterServices.GetUninitializedObject(typeof(ModuleCreator));
                        var error = new object[1];
                        // ConnectDB takes one out parameter; Invoke writes it back into the
                        // one-element array, so error[0] holds its message afterwards, which the
                        // test expects to be empty.
                        typeof(ModuleCreator).GetMethod("ConnectDB", Any).Invoke(creator, error);
                        values["error"] = (string)error[0];
                        // Invoke wraps the method's exception in TargetInvocationException; the
                        // filter swallows only a NullReferenceException inside it, so any other
                        // failure still ends the run.
                        try { typeof(ModuleCreator).GetMethod("CreateGuiMasterModule", Any).Invoke(creator, null); }
                        catch (TargetInvocationException e) when (e.InnerException is NullReferenceException) { } // no window without WPF
                    }
                    else
                        creator = ModuleCreator.GetInstance();
                    // A null field gives "none"; for example, MonoDevice yields
                    // "PlantDataFlowHelper GUIMasterManager none" before its panes are appended.
                    values["modules"] = string.Join(" ", Array.ConvertAll(new[] { "_multiProjectDataFlow", "_guiMasterModule", "_svmModule" },
                        field => typeof(ModuleCreator).GetField(field, Any).GetValue(creator)?.GetType().Name ?? "none"));
                    // the panes of GUIMaster.xml, listed once the start has found those that it requires
                    var panes = (IList)typeof(GUIMasterManager).GetField("_guiMasterControlModels", Any).GetValue(typeof(ModuleCreator).GetField("_guiMasterModule", Any).GetValue(creator));
                    foreach (object pane in panes)
                        values["modules"] += " " + pane.GetType().GetProperty("Name", Any).GetValue(pane);
                    // The static _instance field is read directly, without calling any accessor,
                    // so the value shows whether the start itself created the manager; null is
                    // reported as "none".
                    var database = (PlantDatabaseManager.DatabaseManager)typeof(PlantDatabaseManager.DatabaseManager).GetField("_instance", Any).GetValue(null);
                    values["database"] = database == null ? "none" : database.ConnectorInterface.DBPathMHCatalogue;
                    string catalogueError;
                    // Device codes are joined with commas, for example "F411,F412" for
                    // NoDeviceDef.
                    values["catalogue"] = database == null ? "none" : string.Join(",", database.GetEveryDevice(out catalogueError).Select(d => d.Code)); // the device selector's list
                    break;
            }
            return values;
        }

        // What a product's set-up does, on a data folder cleared of what an earlier run left there (all but app.ini and the folders
        // that the start made): the product's folder beside the program is copied into the data folder, its Shared folder into the
        // shared folder, and each database that appParams names is made from its schema beside the program and the product's rows
        // (<database name>.sql), the localisation database with its key.
        internal static void InstallShippedData(string product)
        {
            // The shipped folder is named after the product and sits in the base directory of the
            // test assembly.
            string data = AppFolderManager.AppDataFolder, shipped = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, product);
            // The kept list starts with app.ini and grows by every folder that GetFolder can
            // resolve.
            var kept = new List<string> { Path.Combine(data, "app.ini") };
            foreach (FolderTypes type in Enum.GetValues(typeof(FolderTypes)))
                try { kept.Add(AppFolderManager.GetFolder(type)); } catch (KeyNotFoundException) { }
            // Only the data folder's top-level entries are checked; anything not kept is deleted,
            // with folders removed with their contents.
            foreach (string entry in Directory.GetFileSystemEntries(data))
                if (!kept.Contains(entry))
                {
                    if (Directory.Exists(entry))
                        Directory.Delete(entry, true);
                    else
                        File.Delete(entry);
                }
            // The shared Localization folder is removed so that the copy below fills it only from
            // the shipped files.
            string shared = Path.Combine(AppFolderManager.CalberixGroupSharedFolder, "Localization");
            if (Directory.Exists(shared))
                Directory.Delete(shared, true);
            foreach (string file in Directory.GetFiles(shipped, "*", SearchOption.AllDirectories))
            {
                // The name is the path relative to the shipped folder; the +1 drops the separator,
                // so ".../MultiDevice/Shared/x" becomes "Shared/x".
                string name = file.Substring(shipped.Length + 1);
                // The .sql files hold rows that MakeDatabase reads; they are not copied.
                if (name.EndsWith(".sql"))
                    continue;
                // Names under Shared keep that prefix and go beneath CalberixGroupFolder, so they
                // land in its Shared subfolder; all other files go beneath the data folder.
                string target = name.StartsWith("Shared" + Path.DirectorySeparatorChar) ? Path.Combine(AppFolderManager.CalberixGroupFolder, name) : Path.Combine(data, name);
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target, true);
            }
            // The appParams paths are format strings that take the data folder as argument 0.
            if (AppAttributes.IsDbBasedApplication)
            {
                foreach (string working in new[] { AppAttributes.PathWorking, AppAttributes.PathWorking2 })
                    if (Directory.Exists(string.Format(working, data)))
                        Directory.Delete(string.Format(working, data), true);
                // Both project databases use the MHPrj schema; the catalogue's file name comes
                // from the connection string once its "Data Source=" prefix is cut off.
                MakeDatabase(shipped, string.Format(AppAttributes.DBCataloguePath, data), "MHCatalogue", null);
                MakeDatabase(shipped, string.Format(AppAttributes.DBPrjPath, data), "MHPrj", null);
                MakeDatabase(shipped, string.Format(AppAttributes.DBPrj2Path, data), "MHPrj", null);
                MakeDatabase(shipped, string.Format(AppAttributes.ConnectionStr, data).Substring("Data Source=".Length), "Catalogue", null);
            }
            else if (AppAttributes.LocDbName != null)
                MakeDatabase(shipped, Path.Combine(AppFolderManager.LocalizationDbFolder, AppAttributes.LocDbName), "Catalogue", AppAttributes.DbLocPwd);
        }

        private static void MakeDatabase(string shipped, string file, string schema, string password)
        {
            // the name after the last backslash of the appParams path, which Mono keeps in the name of the file
            string rows = Path.Combine(shipped, Path.GetFileNameWithoutExtension(file.Substring(file.LastIndexOf('\\') + 1)) + ".sql");
            // File.Delete raises no error when the file is absent, so each call starts from an
            // empty database whether or not an earlier run left one.
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.Delete(file);
            // When a password is given, it is added to the connection string, so the file is
            // opened with the same password that the program is given.
            using (var connection = new SQLiteConnection("data source=" + file + (password == null ? "" : ";password=" + password)))
            {
                connection.Open();
                // The schema and the optional rows run as one command text; a product without a
                // rows file gets empty tables.
                using (var command = new SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", schema + ".sql"))
                    + (File.Exists(rows) ? File.ReadAllText(rows) : ""), connection))
                    command.ExecuteNonQuery();
            }
            // Clearing the pools releases the connections that SQLite keeps open, so the file is
            // free for the program to open.
            SQLiteConnection.ClearAllPools();
        }

        /// <summary>
        /// Members of any visibility, whether instance or static; every reflective lookup in this
        /// class uses these flags.
        /// </summary>
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        // ModuleCreator's SVM from the product's shipped data with a plant rule and AppHelper.InitManagers' controller (PlantJobsRun.StartController).
        private static void Validate(Dictionary<string, string> values)
        {
            // The MultiDevice data is always installed here, whichever product the domain started.
            InstallShippedData("MultiDevice");
            AppAttributes.PlantRulesXml = Path.Combine(Path.GetTempPath(), "macAddressRule.xml"); // the test's own plant rule, beside the installed rules
            // The rule points at the macAddress leaf of each device item in the plant.
            File.WriteAllText(AppAttributes.PlantRulesXml, "<rules><rule name='macaddress'><leaf dataSource='plant' itemLeaf='device' leaf='macAddress'/></rule></rules>");
            Localize.InitResManager();

            // Only the SVM is created and its events are hooked up; the creator's other fields
            // stay null.
            var creator = (ModuleCreator)FormatterServices.GetUninitializedObject(typeof(ModuleCreator));
            typeof(ModuleCreator).GetMethod("CreateSVMModule", Any).Invoke(creator, null);
            typeof(ModuleCreator).GetMethod("AssignSvmEvents", Any).Invoke(creator, null);
            var svm = (SVM.SVM)typeof(ModuleCreator).GetField("_svmModule", Any).GetValue(creator);

            PlantDataFlowHelper flow = PlantDataFlowHelper.GetInstance();
            PlantJobsRun.StartController(flow, creator, svm);
            flow.NewPlant();
            // The MAC address "00:11:22" is one that the rule reports as not valid, as the test
            // expects.
            var device = new PlantDatabaseManager.Device(new CyneVex.CatalogueDeviceMC { Code = "2001", IdItem = 2001 }) { PlantGuid = Guid.NewGuid(), MacAddress = "00:11:22" };
            flow.AddDevice(device, null, AddDeviceMode.CopyAndPaste);

            // The group held before validation is kept, so the loop below can tell when the
            // controller stores a new one.
            FieldInfo result = typeof(AppController).GetField("_projectValidityGroup", Any);
            object before = result.GetValue(AppHelper.Controller);
            AppHelper.Controller.Validate();
            var group = (ProjectValidityGroup)result.GetValue(AppHelper.Controller);
            // The loop polls every 100 ms for at most 200 rounds, which is about 20 seconds; if
            // nothing changes, the old group is used.
            for (int i = 0; i < 200 && group == before; i++)
            {
                Thread.Sleep(100);
                group = (ProjectValidityGroup)result.GetValue(AppHelper.Controller);
            }
            // Only the items of owner id -101 for this device are taken; their descriptions are
            // joined with "|".
            List<ValidityItem> items = group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -101 }, device.Guid);
            values["plantItems"] = string.Join("|", items.ConvertAll(item => item.ItemValidityDescription));
        }

        // The menu's language change it → en with a device's project open: each change's result and a director's text, and where the product
        // validates, the SVM's language and whether the project was validated again. A box that an error shows is answered and kept.
        internal static void ChangeLanguageThereAndBack(Dictionary<string, string> values)
        {
            // The SVM is null for a product without one, as for MonoDevice; then there is no
            // waiting and no SVM details are recorded, so the entry reads like "True Nuovo
            // impianto".
            var svm = (SVM.SVM)typeof(AppController).GetField("_svmModule", Any).GetValue(AppHelper.Controller);
            FieldInfo result = typeof(AppController).GetField("_projectValidityGroup", Any);
            // The answer is armed once, before both changes; any caption that it catches ends up
            // under "box", which the test requires to be absent.
            ControllerRun.AnswerBox(values, System.Windows.Forms.DialogResult.OK);
            foreach (string language in new[] { "it", "en" })
            {
                // Because of the reset, a non-null value after the change can only come from a new
                // validation.
                result.SetValue(AppHelper.Controller, null); // the SVM hands on the same validity group each time
                values[language] = AppHelper.Controller.ChangeLanguage(AppHelper.Controller, language) + " " + Localize.GetString("plantNotSaved");
                // Polling runs only when an SVM exists, for at most about 20 seconds.
                for (int i = 0; svm != null && i < 200 && result.GetValue(AppHelper.Controller) == null; i++)
                    Thread.Sleep(100);
                if (svm != null)
                    values[language] += " " + typeof(SVM.SVM).GetField("_langCode", Any).GetValue(svm) + " " + (result.GetValue(AppHelper.Controller) != null);
            }
        }

        /// <summary>
        /// Most entries join several attributes with spaces, and the test compares each whole
        /// string.
        /// </summary>
        private static void ReadSections(Dictionary<string, string> values)
        {
            values["brand"] = AppAttributes.Brand + " " + AppAttributes.GetApplicationVersion() + " " + AppParamsHelper.GetSoftwareFriendlyName();
            values["localizerDb"] = AppAttributes.LocDbName + " " + AppAttributes.DbLocPwd;
            values["modules"] = string.Join(",", AppAttributes.DependentModulesLocation);
            // The protocol version is read by key from the raw attribute dictionary, not from a
            // typed attribute.
            values["protocol"] = (string)AppParamsHelper.GetAppAttributes()["watershedVer"];
            values["director"] = AppAttributes.CreatorSwNamePath;
            values["guiMaster"] = AppAttributes.MenuKey + " " + AppAttributes.ConfigurationMenuKey + " " + AppAttributes.ConnectionManager + " " + AppAttributes.ValidityManagerPresent;
            // The server path and the file name are joined with no separator.
            values["update"] = AppAttributes.UpdateServerPath + AppAttributes.UpdateCheckXmlFileName;
            values["svm"] = AppAttributes.PlantRulesXml + " " + AppAttributes.PlantManagerXmlFileName;
            DeviceAttributes pelsario = AppAttributes.GetDeviceAttribute("2001_2_1");
            // The cast throws if the device's protocol information is of another type.
            var pelsarioInfos = (PELSARIOProtocolInfos)pelsario.ProtocolInformations;
            // For example, "HID 0x2001 2 1.0-2.9": the bootloader tool, the device code, the
            // number of device ids and the upload range.
            values["pelsario"] = pelsarioInfos.BootloaderToolId + " " + pelsarioInfos.DeviceCodeEthOpen + " " + pelsarioInfos.DeviceIdList.Count + " " + pelsario.UplRange;
            // The entry holds the extras' project folder and the first dependency of the first
            // download rule.
            values["extras"] = pelsario.ExtrasDefinition.ProjectDefinition.ProjectXmlDir + " " + pelsario.ExtrasDefinition.GetRulesForDownload()[0].Dependencies[0];
            // The entry holds the password of the "old" extension and the number of old project
            // formats.
            values["conversions"] = pelsario.ConversionManager.ManagedExtension.GetExtension("old").Password + " " + pelsario.OldProjectFormats.Count;
        }
    }

    public class StartTests
    {
        /// <summary>
        /// There is one run per product; all expect language "en" and log level 0, and only
        /// NoDeviceDef is database-based.
        /// </summary>
        [Theory]
        [InlineData("MonoDevice", AppType.MonoConfigurator, GuiMasterVisualMode.ConfigurationMode, "False")]
        [InlineData("MultiDevice", AppType.MultiConfigurator, GuiMasterVisualMode.PlantManagement, "False")]
        [InlineData("NoDeviceDef", AppType.MultiConfiguratorNoDeviceDef, GuiMasterVisualMode.PPNDD, "True")]
        public void StartPlacesAppParamsReadsIniMakesFoldersAndStartsLogs(string product, AppType type, GuiMasterVisualMode visualMode, string db)
        {
            // A null action returns only the values that Start records for every run.
            Dictionary<string, string> values = ProductStart.Run(product, null);

            Assert.Equal("True", values["appParams"]);
            Assert.Equal(((int)type).ToString(), values["type"]);
            Assert.Equal(((int)visualMode).ToString(), values["visual"]);
            Assert.Equal(db, values["db"]);
            Assert.Equal("en", values["language"]);
            Assert.Equal("0", values["logLevel"]);
            Assert.Contains("Language=en", values["ini"]);
            Assert.Equal("True", values["logger"]);
        }

        [Fact]
        public void AppParamsSectionsAreReadIntoTheApplicationAttributes()
        {
            // The expected strings come from the MultiDevice product's appParams, each joined in
            // the same order that ReadSections uses.
            Dictionary<string, string> values = ProductStart.Run("MultiDevice", "sections");

            Assert.Equal("CalraVia 2.1.7 Plant_Configurator", values["brand"]);
            Assert.Equal("PlantDevices.db3 plant-localizer", values["localizerDb"]);
            Assert.Equal("modules", values["modules"]);
            Assert.Equal("2.0", values["protocol"]);
            Assert.Equal("configurator/creator_sw/name", values["director"]);
            Assert.Equal("plantMenu configurationMenu 1 True", values["guiMaster"]);
            Assert.Equal("http://127.0.0.1:8088/updates/check.xml", values["update"]);
            Assert.Equal("plantRules.xml plantManager.xml", values["svm"]);
            Assert.Equal("HID 0x2001 2 1.0-2.9", values["pelsario"]);
            Assert.Equal("0 5", values["extras"]);
            Assert.Equal("old-project 1", values["conversions"]);
        }

        [Fact]
        public void ABTesuXPDeviceGetsTheBTesuProtocolProvider()
        {
            var protocol = new System.Xml.XmlDocument();
            // The Concat call builds an empty user and password pair for each of the five names,
            // for example "<ftp_user_uploadCfg/><ftp_pwd_uploadCfg/>".
            protocol.LoadXml("<protocol type='btesuxp'><btesu2Ver>1</btesu2Ver><watershedVer>1</watershedVer><requestUploadVer>1</requestUploadVer><passwords><ftp>"
                + string.Concat(new[] { "uploadCfg", "downloadCfg", "updateFw", "ConfRecovery", "UpdateRecovery" }.Select(f => "<ftp_user_" + f + "/><ftp_pwd_" + f + "/>"))
                + "</ftp><confPwd/><defaultPwd/><extraPwd/><zipFrwPassword/></passwords><deviceCodeEthOpen>0x3001</deviceCodeEthOpen>"
                + "<deviceID>3001</deviceID><managedFirmwareVersion>1.0-2.9</managedFirmwareVersion><deviceFriendlyName>XP</deviceFriendlyName></protocol>");

            CalraVia.GUIDirector.Model.ManagedProtocolProvider provider;
            // The node is parsed directly in the test's own domain, with no product start.
            Assert.IsType<BTEsuProtocolInfos>(AppParamsParser.ParseProtocolNode(protocol.DocumentElement, "", "", out provider));
            Assert.Equal(CalraVia.GUIDirector.Model.ManagedProtocolProvider.BTESU3, provider);
        }

        [Fact]
        public void UnhandledErrorIsReportedInNotHandledErrorTxt()
        {
            string report = ProductStart.Run("MonoDevice", "unhandled")["report"];

            Assert.Contains("outer", report);
            Assert.Contains("System.InvalidOperationException", report);
            Assert.Contains("inner", report);
        }

        [Fact]
        public void LanguageChangeReloadsTheTexts()
        {
            Dictionary<string, string> values = ProductStart.Run("MultiDevice", "language");

            Assert.Equal("New plant", values["en"]);
            Assert.Equal("True it Nuovo impianto", values["it"]);
        }

        [Fact]
        public void LanguageChangeWithADevicesProjectOpenReloadsTheTextsAndValidatesAgain()
        {
            // MonoDevice needs a controller that has its project open, so it goes through
            // ControllerRun, whereas MultiDevice goes through ProductStart.
            Dictionary<string, string> mono = ControllerRun.Run("MonoDevice", "changeLanguage");
            Dictionary<string, string> multi = ProductStart.Run("MultiDevice", "changeLanguage");

            Assert.Equal(new[] { "True Nuovo impianto", "True New plant" }, new[] { mono["it"], mono["en"] });
            Assert.Equal(new[] { "True Nuovo impianto it True", "True New plant en True" }, new[] { multi["it"], multi["en"] });
            // The absence of "box" on both sides shows that no message box appeared during either
            // language change.
            Assert.False(mono.ContainsKey("box") || multi.ContainsKey("box"));
        }

        [Fact]
        public void EachProductMakesItsModulesFromTheShippedDataAndOneWithDbOpensTheDatabasesOfItsSetUp()
        {
            Dictionary<string, string> values = ProductStart.Run("MonoDevice", "modules");

            Assert.Equal("none", values["database"]);
            Assert.Equal("PlantDataFlowHelper GUIMasterManager none sdc", values["modules"]);
            // MultiDevice has all three modules and lists its panes after them.
            Assert.Equal("PlantDataFlowHelper GUIMasterManager SVM sdc validityManager BackOffice deviceSelector upnpSearcher plantManager",
                ProductStart.Run("MultiDevice", "modules")["modules"]);
            values = ProductStart.Run("NoDeviceDef", "modules");
            // NoDeviceDef has no data flow and no SVM, but it has a database manager that points
            // at catalogue.db.
            Assert.EndsWith("catalogue.db", values["database"]);
            Assert.Equal("F411,F412", values["catalogue"]);
            Assert.Equal("", values["error"]);
            Assert.Equal("none GUIMasterManager none deviceSelector upnpSearcher plantManager3", values["modules"]);
        }

        [Fact]
        public void ValidateHandsThePlantToTheSvmAndTheControllerGetsItsResult()
        {
            // The validate action always uses the MultiDevice data with the MAC-address rule.
            string plantItems = ProductStart.Run("MultiDevice", "validate")["plantItems"];

            Assert.Contains("00:11:22 is not a valid", plantItems);
        }
    }
}
