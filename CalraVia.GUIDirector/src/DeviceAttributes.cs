/*
 * Describes one supported device model: its identity, firmware version numbers, data folders,
 * protocol, and the XPath strings used to read and write settings in its project XML.
 * ProjectXmlManager reads the instance path fields, and the constants give default XPath values.
 * Folder properties are derived from the application data folder plus FolderName, so FolderName
 * must be set before they are used. GetPrjFileFormat detects which legacy project layout a folder
 * holds, using the registered OldProjectFormat list. InitDefaultExtras loads the restore-folder
 * extras that GetBTFileInfoListForFwUpdate later filters.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Model;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Model;

namespace CalraVia.GUIDirector
{
    public class DeviceAttributes : DeviceInformationBase
    {
        private const string _staticResourcesFolderName = "resources";

        #region Xpath parameters
        internal const string DevicelangXpathDefault = @"configurator/setup/device/lang";
        internal const string TimezoneXpathDefault = @"configurator/setup/clock/timezone";
        internal const string ProjectNameXpathDefault = @"configurator/setup/projectName";
        internal const string DeviceTypeXpathDefault = @"project/device/model"; // only valid for old devices, for 2.0 project see DeviceType field
        internal const string PEEnabledXPath = "project/device/ip_vdes/entrance_panels/enabled";
        internal const string PEBaseAddressXPath = "project/device/ip_vdes/base_address/entrance_panels_system";
        internal const string PELowAddressXPath = "project/device/ip_vdes/entrance_panels/low_address";
        internal const string PEHighAddressXPath = "project/device/ip_vdes/entrance_panels/high_address";
        internal const string PIEnabledXPath = "project/device/ip_vdes/handsets/enabled";
        internal const string PIBaseAddressXPath = "project/device/ip_vdes/base_address/handsets_system";
        internal const string PILowAddressXPath = "project/device/ip_vdes/handsets/low_address";
        internal const string PIHighAddressXPath = "project/device/ip_vdes/handsets/high_address";
        #endregion

        #region private members
        /// <summary>
        /// Null until InitDefaultExtras runs; GetBTFileInfoListForFwUpdate treats null and empty
        /// alike.
        /// </summary>
        private List<BTFileInfo> _defaultExtras;
        private readonly DeviceTypeIdentifier _deviceType;
        private readonly int _idItem;
        /// <summary>
        /// Firmware version parts; both stay 0 when the parameterless constructor is used, which
        /// makes IsDeviceFirmwareVVRRSet false.
        /// </summary>
        private readonly int _v;
        private readonly int _r;
        private ManagedProtocolProvider _protocol;
        #endregion

        #region internal fields

        internal string BabelfishMHZDir;
        internal string SvmXmlFileName;

        internal string TimeZonePath;
        internal string DeviceLangPath;
        internal string ProjectNamePath;
        internal string DeviceTypePath;
        internal TxtResourceManager ResManager;

        internal string PEEnabledPath;
        internal string PEBaseAddressPath;
        internal string PELowAddressPath;
        internal string PEHighAddressPath;

        internal string PIEnabledPath;
        internal string PIBaseAddressPath;
        internal string PILowAddressPath;
        internal string PIHighAddressPath;
        #endregion

        public DeviceAttributes(string deviceId, int idItem, int v, int r)
            : this()
        {
            _deviceType = new DeviceTypeIdentifier(deviceId);
            _idItem = idItem;
            _v = v;
            _r = r;
        }

        #region old project format related fields definitions
        internal string ProjectParameterNamePath = @"configurator/setup/projectName";
        internal string ProjectAddressBookNamePath = @"Addressbook/Name";
        internal string ProjectParameterUIDPath = @"projectXML/cfgSCS/UID";
        internal string ProjectAddressBookUIDPath = @"Addressbook/UID";
        internal string ProjectPlantTypePath = @"Addressbook/HouseTyp";
        internal string ProjectCallingModePath = @"Addressbook/CallingCode/Mode";

        internal string CreatorSwNamePath = @"configurator/creator_sw/name";
        internal string CreatorSwVerSwPath = @"configurator/creator_sw/ver_sw";
        #endregion

        public DeviceAttributes()
        {
            // Goes through the property setter, so ProtocolInt is initialised as well.
            Protocol = ManagedProtocolProvider.Undefined;
            UploadInfoNode = null;
            OldProjectFormats = new List<OldProjectFormat>();

            DeviceTypeValue = null;
        }

        #region properties
        public DeviceTypeIdentifier DeviceType
        {
            get { return _deviceType; }
        }

        internal int IdItem
        {
            get { return _idItem; }
        }

        internal int V
        {
            get { return _v; }
        }

        internal int R
        {
            get { return _r; }
        }

        public string FolderName { get; set; }

        public string[] UsbVidsPids { get; set; }

        public string DeviceLang { get; set; }

        public bool ManageProjectFile { get; set; }

        public string Conf2PrjFileName { get; set; }

        public string Prj2ConfFileName { get; set; }

        public string ImagePath { get; set; }

        public ManagedProtocolProvider Protocol
        {
            get { return _protocol; }
            set
            {
                _protocol = value;
                // Keeps the integer mirror of the protocol in step on every assignment.
                ProtocolInt = (int) Protocol;
            }
        }

        internal bool UseDefaultPrjConversion
        {
            // Throws if ConversionManager has not been assigned, since it defaults to null.
            get { return ConversionManager.UseDefaultPrjConversion; }
        }

        internal ProtocolInfos ProtocolInformations { get; set; }

        internal bool LocalizerPresent { get; set; }
        internal string SdcXmlFileName { get; set; }
        internal bool SvmPresent { get; set; }

        internal string DeviceTypeValue { get; set; }

        internal string LanguageGroupPath { get; set; }

        internal string LangGroupVVPath { get; set; }
        internal string LangGroupRRPath { get; set; }
        internal string LangGroupBBPath { get; set; }
        internal string LanguageNumPath { get; set; }

        internal ExtrasDefinition ExtrasDefinition { get; set; }
        internal XmlNode UploadInfoNode { get; set; }

        internal string DllCommandExtension { get; set; }

        internal string DeviceFolder
        {
            // Recomputed on every read; for FolderName "dev1" the path is AppDataFolder\dev1, and
            // the folders below nest under it.
            get { return Path.Combine(AppFolderManager.AppDataFolder, FolderName); }
        }

        internal string DefaultProjectFolder
        {
            get { return Path.Combine(DeviceFolder, "defaultProject"); }
        }

        internal string DefaultProjectFullPath
        {
            get { return Path.Combine(DefaultProjectFolder, "project.prj"); }
        }

        internal string CfgRestoreFolder
        {
            get { return Path.Combine(DeviceFolder, "cfgRestore"); }
        }

        internal string StaticResourcesFolder
        {
            get { return Path.Combine(DeviceFolder, _staticResourcesFolderName); }
        }

        internal bool IsDeviceFirmwareVVRRSet
        {
            // Both parts must be positive; v=2 with r=0 counts as unset.
            get { return _v > 0 && _r > 0; }
        }

        internal string BasePath { get; set; }

        internal XDocument TxtConversionNodeDwn { get; set; }

        internal XDocument TxtConversionNodeUp { get; set; }

        [DefaultValue(null)]
        internal ConversionManager ConversionManager { get; set; }

        internal List<OldProjectFormat> OldProjectFormats { get; set; }
        #endregion

        /// <summary>
        /// Returns the first format, in list order, whose .prj file exists in the folder, loads as
        /// XML, has a node at the format's Leaf path, and has a major version equal to VV. For
        /// example, a version whose major part VersionsHelper gives as 2 matches only a format
        /// registered with VV 2. Files that fail to load are skipped rather than thrown. Returns
        /// null when nothing matches.
        /// </summary>
        internal OldProjectFormat GetPrjFileFormat(string folder)
        {
            foreach (var projectFormat in OldProjectFormats)
            {
                // Formats without a .prj entry cannot be identified and are passed over.
                OldProjectPrjFile oldPrjFile = projectFormat.GetPrjFile();
                if (oldPrjFile != null)
                {
                    // read the version in the file corresponding to the arrayprjFiles
                    string prjFileFullPath = Path.Combine(folder, oldPrjFile.Name);
                    if (File.Exists(prjFileFullPath))
                    {
                        var prjFile = new XmlDocument();
                        try
                        {
                            prjFile.Load(prjFileFullPath);
                        }
                        catch
                        {
                            continue;
                        }

                        var versionNode = prjFile.SelectSingleNode(projectFormat.Leaf);
                        if (versionNode == null)
                            continue;

                        string version = versionNode.InnerText;
                        var vers = VersionsHelper.GetVersion(version);
                        if (vers.Major == projectFormat.VV)
                            return projectFormat;
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// Returns a new list on each call, holding only extras whose directory is in the
        /// firmware-update list of ExtrasDefinition. That property must be set whenever extras were
        /// loaded.
        /// </summary>
        internal List<BTFileInfo> GetBTFileInfoListForFwUpdate()
        {
            if (_defaultExtras == null || _defaultExtras.Count == 0)
                return new List<BTFileInfo>();

            var fileList = new List<BTFileInfo>();
            _defaultExtras.ForEach(delegate(BTFileInfo extra)
            {
                if (ExtrasDefinition.FwUpdateExtraListContainsDir(extra.ExtraXmlInfo.Dir))
                    fileList.Add(extra);
            });
            return fileList;
        }

        internal void InitDefaultExtras()
        {
            // Reset on every call, so repeated calls do not accumulate entries and a missing
            // restore folder leaves an empty list.
            _defaultExtras = new List<BTFileInfo>();

            if (!Directory.Exists(CfgRestoreFolder))
                return;

            var dir = new DirectoryInfo(CfgRestoreFolder);
            // Only top-level *.xtz files are picked up; subfolders are not searched.
            foreach (FileInfo file in dir.GetFiles("*.xtz"))
            {
                var info = new BTFileInfo(file.FullName, "EXTRAS_PASSWORD_PLACEHOLDER"); //decrypting with standard password
                info.CreateExtraXMLFileInfo();
                _defaultExtras.Add(info);
            }
        }
    }
}
