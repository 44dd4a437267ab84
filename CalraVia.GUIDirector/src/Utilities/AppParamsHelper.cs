/*
 * Reads the application's appParams.xml through a shared XML properties parser and turns it into
 * one cached table of string-keyed attributes. Along the way it copies many of those values onto
 * the static AppAttributes settings. The first call to GetAppAttributes, any getter built on it,
 * or ReadAppParams runs the parse. Later calls reuse the cached table. ExtractAppParamsXml is
 * separate: it writes the appParams.xml resource embedded in an assembly out to a file. Direct
 * property lookups through GetProperty and PropertyParser do not go through the cache.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;

using CalraVia.Core.Utils;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.GUI;
using CalraVia.UpdateChecker.Model;

namespace CalraVia.GUIDirector.Utilities
{
    /// <summary>
    /// Has only static members, so the cached table is shared by every caller in the process.
    /// </summary>
    internal class AppParamsHelper
    {
        // **** appParams.xml file Xpath's top nodes ****
        private static string _directorXPath = _appParamsConst + "/" + _directorConst;
        /// <summary>
        /// Static initializers run in textual order, so this path resolves to "appParams/guiMaster"
        /// even though the constants it uses are declared further down. That works because consts
        /// are compile-time values.
        /// </summary>
        private static string _guiMasterXPath = _appParamsConst + "/" + _guiMasterConst;
        // **** GuiMaster conf.xml (and appParams.xml) Xpath's and Attributes ****
        private static string _guiMasterConfFileXPath = _guiMasterXPath + "/guiMaster/xml";
        private const string _appParamsConst = "appParams";
        private const string _directorConst = "director";
        private const string _guiMasterConst = "guiMaster";
        private const string _appParamsAttributesUseValidityManager = "useValidityManager";
        private const string _softwareFriendlyName = "softwareFriendlyName";
        private const string _softwareStage = "softwareStage";
        private const string _softwareStatus = "softwareStatus";
        /// <summary>
        /// Stays null until InitAppAttributes completes. Every lazy-load check tests this field
        /// against null.
        /// </summary>
        private static Hashtable _appAttributesHT;

        internal static XmlPropertiesFileParser PropertyParser
        {
            // Each access asks the parser factory for the appParams parser and passes the user's
            // temp directory path. Any caching happens inside that factory, not here.
            get { return XmlPropertiesFileParser.GetAppParamsParserInstance(Path.GetTempPath()); }
        }

        internal static void ExtractAppParamsXml(string xmlDllPath, string appParamsXmlFullName)
        {
            // Assembly.LoadFile loads the assembly from the exact path given, so xmlDllPath must
            // be a full path.
            var dll = Assembly.LoadFile(xmlDllPath);
            // The manifest resource name must match "appParams.xml" exactly.
            // GetManifestResourceStream returns null when no such resource exists.
            Stream resFilestream = dll.GetManifestResourceStream(_appParamsConst + ".xml");
            BTUtil.Copy(resFilestream, appParamsXmlFullName);
        }

        internal static Hashtable GetAppAttributes()
        {
            // Lazy initialization: the file is parsed only on the first call. After that, the same
            // table instance is returned every time.
            if (!ExistsAppAttributesHt())
                InitAppAttributes();
            return _appAttributesHT;
        }

        internal static string GetProperty(string nodeName)
        {
            return PropertyParser.GetProperty(nodeName);
        }

        internal static string GetSoftwareFriendlyName()
        {
            // Reading any attribute through these getters forces the full parse if it has not
            // happened yet.
            return (string) (GetAppAttributes()[_softwareFriendlyName]);
        }

        internal static string GetSplashMessage()
        {
            return (string) (GetAppAttributes())["splashMessage"];
        }

        internal static string GetApplicationLanguages()
        {
            return (string) (GetAppAttributes())["appLanguages"];
        }

        internal static XmlNode GetSpecificBehaviorsNode()
        {
            // SelectSingleNode returns null when the document has no specificBehaviors node, so
            // callers must handle null.
            return PropertyParser.XmlDocument.SelectSingleNode("appParams/application/specificBehaviors");
        }

        // read appParams.xml if hashtable not (yet) initialized
        private static void InitAppAttributes()
        {
            // Values are collected into a local table and published only at the end. If parsing
            // throws partway through, the cached field stays null and the next call starts over.
            var appAttributes = new Hashtable();
            // brand (HOM/BTI/DX)
            appAttributes.Add("brand", PropertyParser.GetProperty("appParams/application/brand"));
            // brand code
            appAttributes.Add("brandCode", PropertyParser.GetProperty("appParams/application/brandCode"));
            // kit languages codes
            appAttributes.Add("kitLanguages", PropertyParser.GetProperty("appParams/application/kitLanguages"));
            // app languages codes
            appAttributes.Add("appLanguages", PropertyParser.GetProperty("appParams/application/appLanguages"));
            // frendly name
            appAttributes.Add(_softwareFriendlyName, PropertyParser.GetProperty("appParams/application/softwareFriendlyName"));
            // splashMessage
            appAttributes.Add("splashMessage", PropertyParser.GetProperty("appParams/application/splashMessage", string.Empty));
            // application version
            string majorVersion = PropertyParser.GetProperty("appParams/application/version/v");
            // Each part is read as a raw string with no numeric check. For example, v=3, r=1, b=42
            // produces "3.1.42" for applicationVersion.
            string minorVersion = PropertyParser.GetProperty("appParams/application/version/r");
            string buildVersion = PropertyParser.GetProperty("appParams/application/version/b");
            appAttributes.Add("applicationVersion", string.Format("{0}.{1}.{2}", majorVersion, minorVersion, buildVersion));
            // application shortcut link text, inserted in setup X files
            appAttributes.Add("link", PropertyParser.GetProperty("appParams/application/link"));
            // application cfg initializer (increment to force changes between sequent releases)
            appAttributes.Add("cfgInitializer", PropertyParser.GetProperty("appParams/application/cfgInitializer", "-1"));
            // application context
            appAttributes.Add("appContext", PropertyParser.GetProperty("appParams/application/appContext", string.Empty));

            // dependent modules location(s)
            string[] depMod = PropertyParser.GetNodeChildrenAttributeValueList("appParams/application/dependentModules", "regPath");
            AppAttributes.DependentModulesLocation.AddRange(depMod);

            // protocol conf path
            if (PropertyParser.ExistNode("appParams/application/protocolConf"))
                AppAttributes.ProtocolManagerConfPath = PropertyParser.GetProperty("appParams/application/protocolConf");

            // Managed Protocol Provider Id
            if (PropertyParser.ExistNode("appParams/application/managedProtocolProviderId"))
                AppAttributes.ManagedProtocolProviderId = PropertyParser.GetProperty("appParams/application/managedProtocolProviderId");

            // localizer db name, name of backup and pwd (use default ones if node not present)
            const string dbXpath = "appParams/application/localizerDb";
            // The same names serve as the XML child element names under localizerDb and as the
            // table keys.
            const string dbNameString = "dbName";
            const string restoreDbNameString = "restoreDbName";
            const string dbPwdString = "dbPwd";
            // If localizerDb exists, all three children are read from it. If it is absent, fixed
            // default values are used for all three, so the three keys are always present.
            if (PropertyParser.ExistNode(dbXpath))
            {
                appAttributes.Add(dbNameString, PropertyParser.GetProperty(dbXpath + "/" + dbNameString));
                appAttributes.Add(restoreDbNameString, PropertyParser.GetProperty(dbXpath + "/" + restoreDbNameString));
                appAttributes.Add(dbPwdString, PropertyParser.GetProperty(dbXpath + "/" + dbPwdString));
            }
            else
            {
                appAttributes.Add(dbNameString, "CalberixGroupDevices.db3");
                appAttributes.Add(restoreDbNameString, "CalberixGroupDevices.db3");
                appAttributes.Add(dbPwdString, "DB_PASSWORD_PLACEHOLDER");
            }
            // Store the retrived or default values
            AppAttributes.LocDbName = appAttributes[dbNameString].ToString();
            AppAttributes.RestoreLocDbName = appAttributes[restoreDbNameString].ToString();
            AppAttributes.DbLocPwd = appAttributes[dbPwdString].ToString();

            // WS version
            if (PropertyParser.ExistNode("appParams/protocol/watershedVer"))
            {
                // The protocol version keys are added only when their node exists. Reading an
                // absent key from the Hashtable indexer yields null rather than an exception.
                appAttributes.Add("watershedVer", PropertyParser.GetProperty("appParams/protocol/watershedVer"));
            }
            // BTEthernet Desktop version
            if (PropertyParser.ExistNode("appParams/protocol/btesu2Ver"))
            {
                appAttributes.Add("btesu2Ver", PropertyParser.GetProperty("appParams/protocol/btesu2Ver"));
            }
            // Request Upload Data version
            if (PropertyParser.ExistNode("appParams/protocol/requestUploadVer"))
            {
                appAttributes.Add("requestUploadVer", PropertyParser.GetProperty("appParams/protocol/requestUploadVer"));
            }

            // dialog for closing application
            bool askUserWhenClosing = false;
            // Resolves to "appParams/guiMaster/askUserWhenClosing". The value stays false when the
            // node is missing, and it is stored as a boxed bool, not a string.
            string xPath = string.Format("{0}/{1}", _guiMasterXPath, "askUserWhenClosing");
            if (PropertyParser.ExistNode(xPath))
            {
                askUserWhenClosing = PropertyParser.GetBoolProperty(xPath);
            }
            appAttributes.Add("askUserWhenClosing", askUserWhenClosing);

            //Menu Params
            AppAttributes.MenuKey = PropertyParser.GetProperty("appParams/guiMaster/menu");
            // The menu value goes into both AppAttributes.MenuKey and the table under "menu".
            appAttributes.Add("menu", AppAttributes.MenuKey);

            // When no configurationMenu node is present, the configuration menu falls back to the
            // main menu key.
            AppAttributes.ConfigurationMenuKey = PropertyParser.ExistNode("appParams/guiMaster/configurationMenu") ? PropertyParser.GetProperty("appParams/guiMaster/configurationMenu") : AppAttributes.MenuKey;

            // Defaults to the string "0" when the connectionManager node is absent.
            AppAttributes.ConnectionManager = PropertyParser.ExistNode("appParams/guiMaster/connectionManager") ? PropertyParser.GetProperty("appParams/guiMaster/connectionManager") : "0";
            appAttributes.Add("connectionManager", AppAttributes.ConnectionManager);

            // name of guiMaster xml configuration file
            if (PropertyParser.ExistNode(_guiMasterConfFileXPath))
                AppAttributes.GuiMasterXmlFileName = PropertyParser.GetProperty(_guiMasterConfFileXPath);

            // Reads the useValidityManager attribute on the guiMaster node, with false as the
            // fallback. IsValidationBased is then set to the same value.
            AppAttributes.ValidityManagerPresent = PropertyParser.GetNodeAttribute(_guiMasterXPath, _appParamsAttributesUseValidityManager, false);
            AppAttributes.IsValidationBased = AppAttributes.ValidityManagerPresent;

            #region DirectorXPathSettings

            // Each director XPath setting is assigned only when its node exists. Otherwise the
            // AppAttributes property keeps whatever value it already had.
            xPath = _directorXPath + "/creatorSwNameNameXPath";
            if (PropertyParser.ExistNode(xPath))
                AppAttributes.CreatorSwNamePath = PropertyParser.GetProperty(xPath);
            xPath = _directorXPath + "/creatorSwVerSwXPath";
            if (PropertyParser.ExistNode(xPath))
                AppAttributes.CreatorSwVerSwPath = PropertyParser.GetProperty(xPath);
            xPath = _directorXPath + "/projectAddressBookNameXPath";
            if (PropertyParser.ExistNode(xPath))
                AppAttributes.ProjectAddressBookNamePath = PropertyParser.GetProperty(xPath);
            xPath = _directorXPath + "/projectParameterUIDXPath";
            if (PropertyParser.ExistNode(xPath))
                AppAttributes.ProjectParameterUIDPath = PropertyParser.GetProperty(xPath);
            xPath = _directorXPath + "/projectAddressBookUIDXPath";
            if (PropertyParser.ExistNode(xPath))
                AppAttributes.ProjectAddressBookUIDPath = PropertyParser.GetProperty(xPath);
            xPath = _directorXPath + "/projectPlantTypeXPath";
            if (PropertyParser.ExistNode(xPath))
                AppAttributes.ProjectPlantTypePath = PropertyParser.GetProperty(xPath);

            xPath = _directorXPath + "/projectCallingModeXPath";
            if (PropertyParser.ExistNode(xPath))
                AppAttributes.ProjectCallingModePath = PropertyParser.GetProperty(xPath);

            #endregion

            // append Software friendly name to App attributes (option in AppParams.xml or default)
            AppAttributes.SoftwareFriendlyName = appAttributes[_softwareFriendlyName].ToString();

            // append version to App attributes (option in AppParams.xml or default)
            AppAttributes.SetApplicationVersion(majorVersion, minorVersion, buildVersion);

            // brand
            AppAttributes.Brand = appAttributes["brand"].ToString();

            // append new parameters to App attributes
            AppAttributes.Link = appAttributes["link"].ToString();

            // manage Content Type section (AppParams.xml presence of attributes controls result, default is background)
            AppParamsParser.ParseContentType();
            // if Content Type is nothing then insert default background image path
            if (AppAttributes.VisualMode == GuiMasterVisualMode.NothingVisual)
            {
                // This check runs after ParseContentType, so it sees VisualMode as that call
                // leaves it. The image path is recorded only for the nothing-visual mode.
                appAttributes.Add("nothingImagePath", AppAttributes.ImagePath);
            }

            // updates info
            AppAttributes.UpdateServerPath = PropertyParser.GetProperty("appParams/lastVersionInfo/folderPath",
                                                                        "badUrl");
            // "badUrl" acts as the marker for a missing folderPath. The check below compares
            // against that exact string.
            AppAttributes.UpdateCheckXmlFileName = PropertyParser.GetProperty("appParams/lastVersionInfo/xmlName", "check.xml");

            // if missing disable AUTO updates
            if (AppAttributes.UpdateServerPath.Equals("badUrl"))
                AppAttributes.AutomaticUpdateEnabled = false;

            // cfg file Initializer
            AppAttributes.CfgInitializer = int.Parse(appAttributes["cfgInitializer"].ToString());

            // App Context
            AppAttributes.AppContext = appAttributes["appContext"].ToString();

            // SVM section
            if (PropertyParser.ExistNode("appParams/svm/plantRules"))
            {
                // The SVM and plantManager keys below appear in the table only when their nodes
                // exist. Their AppAttributes properties are set only in that case.
                appAttributes.Add("plantRules", PropertyParser.GetProperty("appParams/svm/plantRules"));
                AppAttributes.PlantRulesXml = appAttributes["plantRules"].ToString();
            }

            // Multi Project Validation Support
            if (PropertyParser.ExistNode("appParams/svm/multiProjectValidation"))
            {
                appAttributes.Add("multiProjectValidation", PropertyParser.GetProperty("appParams/svm/multiProjectValidation"));
                AppAttributes.MultiProjectValidationXml = appAttributes["multiProjectValidation"].ToString();
            }

            // plantManager coafiguration file name
            if (PropertyParser.ExistNode("appParams/plantManager/confFile"))
            {
                appAttributes.Add("plantManagerCfgFile", PropertyParser.GetProperty("appParams/plantManager/confFile"));
                AppAttributes.PlantManagerXmlFileName = appAttributes["plantManagerCfgFile"].ToString();
            }
            // localizer database name if node is present
            AppParamsParser.ParseDbNode(PropertyParser.XmlDocument);
            // Both parsers receive the same XmlDocument. SelectSingleNode passes null here when
            // there is no devices node.
            AppParamsParser.ParseDevices(PropertyParser.XmlDocument.SelectSingleNode("appParams/devices"));

            // protocol operations disabled ?
            bool protocolOpDisabled;
            if (PropertyParser.ExistNode("appParams/guiMaster/protocolOpDisabled"))
            {
                // The key is added only when the node exists and bool.TryParse accepts its text,
                // such as "true" or "False". Any other text leaves the key absent rather than
                // false.
                if (bool.TryParse(PropertyParser.GetProperty("appParams/guiMaster/protocolOpDisabled"), out protocolOpDisabled))
                    appAttributes.Add("protocolOpDisabled", protocolOpDisabled);
            }


            // software status

            if (PropertyParser.ExistNode("appParams/application/status"))
            {
                // Enum.Parse is case-sensitive here. It throws an ArgumentException for a name
                // that is not in Status, and it also accepts numeric strings. The table stores the
                // enum name, not the raw XML text.
                AppAttributes.SoftwareStatus = (Status)Enum.Parse(typeof(Status), PropertyParser.GetProperty("appParams/application/status"));
                appAttributes.Add(_softwareStatus, AppAttributes.SoftwareStatus.ToString());
            }
            // software stage
            if (PropertyParser.ExistNode("appParams/application/stage"))
            {
                // Follows the same parsing rules as status, using the Stage enum. The key exists
                // only when the stage node is present.
                AppAttributes.SoftwareStage = (Stage)Enum.Parse(typeof(Stage), PropertyParser.GetProperty("appParams/application/stage"));
                appAttributes.Add(_softwareStage, AppAttributes.SoftwareStage.ToString());
            }
            // The finished table is published only at this point, which marks initialization as
            // done for every later call.
            _appAttributesHT = appAttributes;
        }

        private static bool ExistsAppAttributesHt()
        {
            // This null test is the only signal that the attributes have been loaded.
            return !(_appAttributesHT == null);
        }

        internal static void ReadAppParams()
        {
            // Does the same lazy load as GetAppAttributes without returning the table. It lets
            // startup code force the parse, and with it the AppAttributes assignments, ahead of
            // time.
            if (!ExistsAppAttributesHt())
                InitAppAttributes();
        }
    }
}
