using System;
using System.Collections.Generic;
using System.IO;
using CalraVia.Core;
using CalraVia.GUIDirector;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Reflection;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Runs the program's start (what Main and AppHelper.InitApplication do before the first window) for one
    /// product in its own application domain: the start keeps its state in static classes, as the program does.
    /// </summary>
    public class ProductStart : MarshalByRefObject
    {
        public static Dictionary<string, string> Run(string product, string action)
        {
            AppDomain domain = AppDomain.CreateDomain(product, null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                var start = (ProductStart)domain.CreateInstanceAndUnwrap(typeof(ProductStart).Assembly.FullName, typeof(ProductStart).FullName);
                return start.Start(product, action);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        public Dictionary<string, string> Start(string product, string action)
        {
            var values = new Dictionary<string, string>();
            string productDll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CalraVia.Product." + product + ".dll");
            values["logLevel"] = AppHelper.PrepareApplication(productDll).ToString();
            AppHelper.InitApplication();
            values["type"] = ((int)AppAttributes.ApplicationType).ToString();
            values["visual"] = ((int)AppAttributes.VisualMode).ToString();
            values["db"] = AppAttributes.IsDbBasedApplication.ToString();
            values["language"] = AppAttributes.Language;
            values["appParams"] = File.Exists(Path.Combine(Path.GetTempPath(), "appParams.xml")).ToString();
            values["ini"] = File.ReadAllText(Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), "app.ini"));
            values["logger"] = (LogManager.MyLogger != null && Directory.Exists(AppFolderManager.GetFolder(FolderTypes.LogFolder))).ToString();
            switch (action)
            {
                case "sections":
                    ReadSections(values);
                    break;
                case "unhandled":
                    LogHelper.LogNotHandledErrorInFile(new InvalidOperationException("outer", new ArgumentException("inner")));
                    values["report"] = File.ReadAllText(Path.Combine(AppFolderManager.GetFolder(FolderTypes.LogFolder), "NotHandledError.txt"));
                    break;
                case "language":
                    Localize.InitResManager();
                    values["en"] = Localize.GetString("plantNotSaved");
                    values["xx"] = Localize.TryInitResManager("xx").ToString() + " " + AppAttributes.Language;
                    values["it"] = Localize.TryInitResManager("it").ToString() + " " + AppAttributes.Language + " " + Localize.GetString("plantNotSaved");
                    break;
                case "plugin":
                    SpecificBehaviorsManager manager = SpecificBehaviorsManager.CreateInstance(AppParamsHelper.GetSpecificBehaviorsNode(), AppFolderManager.AppDataFolder);
                    values["plugin"] = manager.GetFirstSpecificBehavior().GetType().FullName;
                    values["confFile"] = manager.GetFirstSpecificBehavior().ConfFileFullPath;
                    break;
            }
            return values;
        }

        private static void ReadSections(Dictionary<string, string> values)
        {
            values["brand"] = AppAttributes.Brand + " " + AppAttributes.GetApplicationVersion() + " " + AppParamsHelper.GetSoftwareFriendlyName();
            values["localizerDb"] = AppAttributes.LocDbName + " " + AppAttributes.DbLocPwd;
            values["modules"] = string.Join(",", AppAttributes.DependentModulesLocation);
            values["protocol"] = (string)AppParamsHelper.GetAppAttributes()["watershedVer"];
            values["director"] = AppAttributes.CreatorSwNamePath;
            values["guiMaster"] = AppAttributes.MenuKey + " " + AppAttributes.ConfigurationMenuKey + " " + AppAttributes.ConnectionManager + " " + AppAttributes.ValidityManagerPresent;
            values["update"] = AppAttributes.UpdateServerPath + AppAttributes.UpdateCheckXmlFileName;
            values["svm"] = AppAttributes.PlantRulesXml + " " + AppAttributes.PlantManagerXmlFileName;
            DeviceAttributes pelsario = AppAttributes.GetDeviceAttribute("2001_2_1");
            var pelsarioInfos = (PELSARIOProtocolInfos)pelsario.ProtocolInformations;
            values["pelsario"] = pelsarioInfos.BootloaderToolId + " " + pelsarioInfos.DeviceCodeEthOpen + " " + pelsarioInfos.DeviceIdList.Count + " " + pelsario.UplRange;
            values["extras"] = pelsario.ExtrasDefinition.ProjectDefinition.ProjectXmlDir + " " + pelsario.ExtrasDefinition.GetRulesForDownload()[0].Dependencies[0];
            values["conversions"] = pelsario.ConversionManager.ManagedExtension.GetExtension("old").Password + " " + pelsario.OldProjectFormats.Count;
            var btesu = (BTEsuProtocolInfos)AppAttributes.GetDeviceAttributesByIdItem(3001).ProtocolInformations;
            values["btesu"] = btesu.Ftp_user_updateFw + " " + btesu.RetryDelayOnReboot + " " + btesu.RebootMinDelay + " " + btesu.CustomChecksParameters.Count;
        }
    }

    public class StartTests
    {
        [Theory]
        [InlineData("MonoDevice", AppType.MonoConfigurator, GuiMasterVisualMode.ConfigurationMode, "False")]
        [InlineData("MultiDevice", AppType.MultiConfigurator, GuiMasterVisualMode.PlantManagement, "False")]
        [InlineData("NoDeviceDef", AppType.MultiConfiguratorNoDeviceDef, GuiMasterVisualMode.PPNDD, "True")]
        public void StartPlacesAppParamsReadsIniMakesFoldersAndStartsLogs(string product, AppType type, GuiMasterVisualMode visualMode, string db)
        {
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
            Assert.Equal("firmware 20000 180000 3", values["btesu"]);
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
        public void LanguageChangeReloadsTheTextsAndKeepsTheLanguageWithoutThem()
        {
            Dictionary<string, string> values = ProductStart.Run("MultiDevice", "language");

            Assert.Equal("New plant", values["en"]);
            Assert.Equal("False en", values["xx"]);
            Assert.Equal("True it Nuovo impianto", values["it"]);
        }

        [Fact]
        public void SpecificBehaviorPlugInIsLoadedAsTheProductNamesIt()
        {
            Dictionary<string, string> values = ProductStart.Run("MonoDevice", "plugin");

            Assert.Equal("CalraVia.ModbusBehavior.ModbusBehavior", values["plugin"]);
            Assert.EndsWith("ModbusGraphic.xml", values["confFile"]);
        }
    }
}
