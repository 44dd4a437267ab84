using System;
using System.IO;
using CalraVia.Core.Utils;
using CalraVia.Data.DMController;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using calravia.GUIMaster;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// The start of the application: the product's appParams.xml, the folders, app.ini, the languages and the
    /// logs before the first window; the application controller once the modules exist.
    /// </summary>
    internal static class AppHelper
    {
        internal static AppController Controller { get; private set; }

        /// <summary>
        /// Puts the product's appParams.xml, shipped in the product DLL, where XmlPropertiesFileParser reads it,
        /// reads it, makes the application's folders, starts the logs and reads app.ini (the shipped one the first time). Returns the log level that app.ini sets.
        /// </summary>
        internal static int PrepareApplication(string productDllPath)
        {
            AppParamsHelper.ExtractAppParamsXml(Path.GetFullPath(productDllPath),
                Path.Combine(Path.GetTempPath(), XmlPropertiesFileParser.AppParamsFileName));
            AppParamsHelper.ReadAppParams();
            Version version = AppAttributes.GetApplicationVersion();
            AppFolderManager.Brand = AppAttributes.Brand;
            AppFolderManager.SwFriendlyNameWithVersion = string.Format("{0}_{1}.{2}", AppAttributes.SoftwareFriendlyName, version.Major, version.Minor);
            AppFolderManager.InitAppFolders();
            LogHelper.CreateLogFile();
            LogHelper.CreateTimingLogFile();
            string iniFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), "app.ini");
            if (!File.Exists(iniFile))
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "app.ini"), iniFile);
            IniHelper.ReadIniFile();
            return IniHelper.GetLogLevel();
        }

        /// <summary>Run by the splash before the modules are made: the language of app.ini and the languages of the product.</summary>
        internal static void InitApplication()
        {
            AppParamsHelper.ReadAppParams();
            LogHelper.LogInitInFile(string.Format("{0} {1} starting", AppAttributes.SoftwareFriendlyName, AppAttributes.GetApplicationVersion()), true);
            AppAttributes.Language = IniHelper.GetLanguage();
            CultureHelper.InitCultureDictionary(AppParamsHelper.GetApplicationLanguages());
        }

        /// <summary>
        /// Makes the application controller over the modules that ModuleCreator made. A product without appParams/db
        /// (which ModuleCreator.ConnectDB leaves alone) reads its devices and their language packs on the localisation database that appParams names.
        /// </summary>
        internal static void InitManagers(ModuleCreator moduleCreator, GUIMasterManager guiMaster, IPlantDataFlowHelper dataFlow, SVM.SVM svm)
        {
            string error;
            if (!AppAttributes.IsDbBasedApplication)
                DatabaseManager.GetInstance().SetConnection(AppAttributes.LocDbName, "data source=" + Path.Combine(AppFolderManager.LocalizationDbFolder, AppAttributes.LocDbName)
                    + ";password=" + AppAttributes.DbLocPwd, "EntitySpaces.SQLiteProvider", "DataProvider", DataMangerCtrl.SqlType.All, "esDefault", "1", out error);
            Controller = AppController.GetInstance(moduleCreator, guiMaster, dataFlow, svm);
        }
    }
}
