/*
 * Parses one module element of a protocol XML description into typed fields, exposes them
 * read-only, and converts implicitly into the protocol layer's DeviceModule model. The constructor
 * reads everything in one pass and throws when a required element or attribute is missing, because
 * it dereferences SelectSingleNode results directly. Per-module texts (icons, names, descriptions)
 * are keyed by each id in a dot-separated module_id list, or by "all" when only a single element
 * is given. Bootloader settings fall back to the module's grandparent element. Operations start
 * empty and are filled afterwards through AddOperation.
 */
using CalraVia.Core.Utils;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model;
using CalraVia.GUIDirector.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using DeviceModule_P = CalraVia.Protocol.ProtocolManager.Common.Model.DeviceModule;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    internal class DeviceModule
    {
        /// <summary>
        /// The customCommands child of the module, or null when it is absent. UploadInfoNode is
        /// read from inside it.
        /// </summary>
        private XmlNode _customCommands;
        private XmlNode _uploadInfoNode;

        private int _id;
        private Dictionary<string, string> _icons = new Dictionary<string, string>();
        private List<string> _moduleId;
        private List<string> _conflictId;
        private Dictionary<string, string> _names = new Dictionary<string, string>();
        private Dictionary<string, string> _desc = new Dictionary<string, string>();

        private List<ObjectModel> _modObjs = new List<ObjectModel>();
        private bool _master;
        /// <summary>
        /// Attribute values gathered from the usbVidsPids child through AppParamsParser.
        /// </summary>
        private List<string> _usbVidsPids;
        private string _managedFwVersion;
        private int _applicationId;
        /// <summary>
        /// Raw texts of the application element's dwnRange, uplRange and updRange children, kept
        /// unparsed.
        /// </summary>
        private string _dwnRange;
        private string _uplRange;
        private string _updRange;

        private ExtrasDefinition _extrasDefinition;
        private readonly List<ProtocolOperationInfo> _operations = new List<ProtocolOperationInfo>();
        /// <summary>
        /// Kept as text. It is "0" unless a rebootAfterDownload element supplies another value.
        /// </summary>
        private string _rebootAfterDownload;

        /// <summary>
        /// Left at the enum's default value when neither the module nor its grandparent names a
        /// bootloader.
        /// </summary>
        private BootLoaderId _managedBootloader;

        private string _managedBootloaderGuid;
        /// <summary>
        /// Name text keyed by the first module id of each names entry marked default="1".
        /// </summary>
        private Dictionary<string, string> _defaultName = new Dictionary<string, string>();

        internal DeviceModule(XmlNode module)
        {
            // The id attribute must exist and hold an Int32 number, otherwise this throws.
            _id = Convert.ToInt32(module.Attributes["id"].InnerText);

            _extrasDefinition = ExtraDefinitionParser.ParseExtraDefinition(module.SelectSingleNode("extra"));
            _customCommands = module.SelectSingleNode("customCommands");
            // UploadInfoNode stays null when customCommands is absent or has no upload child.
            if (_customCommands != null)
                _uploadInfoNode = _customCommands.SelectSingleNode("upload");

            // module_id and conflict_id are required and split on '.', so "2.5" becomes ["2","5"].
            // An empty text gives a single empty string.
            _moduleId = module.SelectSingleNode("module_id").InnerText.Split('.').ToList();
            _conflictId = module.SelectSingleNode("conflict_id").InnerText.Split('.').ToList();

            XmlNode unprocessedNode = module.SelectSingleNode("icons");
            List<string> tmpModuleId;

            if (unprocessedNode != null)
            {
                foreach (XmlNode iconNode in unprocessedNode.ChildNodes)
                {
                    if (iconNode.NodeType != XmlNodeType.Comment)
                    {
                        // Each icon entry fans out to every id it lists, so module_id "1.3" with
                        // text "a.png" stores a.png under both "1" and "3". An id that appears in
                        // two entries makes Dictionary.Add throw.
                        tmpModuleId = iconNode.Attributes["module_id"].InnerText.Split('.').ToList();
                        foreach (string module_id in tmpModuleId)
                        {
                            _icons.Add(module_id, iconNode.InnerText);
                        }
                    }
                }
            }
            else
            {
                // Without an icons list, a single icon element is required and its text is stored
                // under "all".
                unprocessedNode = module.SelectSingleNode("icon");
                _icons.Add("all", unprocessedNode.InnerText);
            }
            
            unprocessedNode = module.SelectSingleNode("names");

            if (unprocessedNode != null)
            {
                foreach (XmlNode nameNode in unprocessedNode.ChildNodes)
                {
                    if (nameNode.NodeType != XmlNodeType.Comment)
                    {
                        tmpModuleId = (nameNode.Attributes["module_id"].InnerText.Split('.')).ToList();
                        foreach (string module_id in tmpModuleId)
                            _names.Add(module_id, nameNode.InnerText);
                        // Only the first id of a default entry is recorded, so "4.6" with
                        // default="1" adds a DefaultName entry for "4" alone.
                        if (nameNode.Attributes["default"] != null && 
                            nameNode.Attributes["default"].InnerText == "1")
                          _defaultName.Add(tmpModuleId[0], nameNode.InnerText);

                    }
                }
            }
            else
            {
                // A names list takes precedence. Only without one is a single name element
                // required, stored under "all" like the icon; descriptions follow the same rule.
                unprocessedNode = module.SelectSingleNode("name");
                _names.Add("all", unprocessedNode.InnerText);
            }

            unprocessedNode = module.SelectSingleNode("descriptions"); 
            if (unprocessedNode != null)
            { 
                foreach (XmlNode descriptionNode in unprocessedNode.ChildNodes)
                {
                    if (descriptionNode.NodeType != XmlNodeType.Comment)
                    {
                        tmpModuleId = descriptionNode.Attributes["module_id"].InnerText.Split('.').ToList();
                        foreach (string module_id in tmpModuleId)
                            _desc.Add(module_id, descriptionNode.InnerText);
                    }
                }
            }
            else
            {
                unprocessedNode = module.SelectSingleNode("description");
                _desc.Add("all", unprocessedNode.InnerText);
            }
            
            // The text must be a BootLoaderId member name or a number, otherwise Enum.Parse
            // throws.
            unprocessedNode = module.SelectSingleNode("managedBootloader");
            if (unprocessedNode != null)
                _managedBootloader = (BootLoaderId)Enum.Parse(typeof(BootLoaderId), unprocessedNode.InnerText);
            else
            {
                // Falls back to managedBootloader on the grandparent element, so
                // module.ParentNode.ParentNode must exist here.
                XmlNode parentBootloaderNode = module.ParentNode.ParentNode.SelectSingleNode("managedBootloader");
                string managedBootloader = parentBootloaderNode != null ? parentBootloaderNode.InnerText : null;
                if (managedBootloader != null)
                    _managedBootloader = (BootLoaderId)Enum.Parse(typeof(BootLoaderId), managedBootloader);
            }

            unprocessedNode = module.SelectSingleNode("managedBootloaderGuid");
            if (unprocessedNode != null)
                _managedBootloaderGuid = unprocessedNode.InnerText;
            else
            {
                // Uses the same grandparent fallback as the bootloader. The Guid stays null if
                // neither level provides it.
                XmlNode parentBootloaderGuidNode = module.ParentNode.ParentNode.SelectSingleNode("managedBootloaderGuid");
                string managedBootloaderGuid = parentBootloaderGuidNode != null ? parentBootloaderGuidNode.InnerText : null;
                if (managedBootloaderGuid != null)
                    _managedBootloaderGuid = managedBootloaderGuid;
            }
                

            // Master is true only when the text is exactly "1"; "true" or "01" read as false.
            _master = module.SelectSingleNode("master").InnerText.Equals("1");
            _rebootAfterDownload = "0";
            unprocessedNode = module.SelectSingleNode("rebootAfterDownload");
            if (unprocessedNode != null)
                _rebootAfterDownload = unprocessedNode.InnerText;

            unprocessedNode = module.SelectSingleNode("modObjs");
            // modObjs is required. Every non-comment child's text goes through
            // ObjectModel.FromValue in document order.
            foreach (XmlNode modObjNode in unprocessedNode)
            {
                if (modObjNode.NodeType != XmlNodeType.Comment)
                {
                    _modObjs.Add(ObjectModel.FromValue(modObjNode.InnerText));
                }
            }
            _usbVidsPids = (AppParamsParser.GetNodeChildrenAttributeValueList(module, "usbVidsPids", "value", null)).ToList();

            // managedFirmwareVersion is required and kept as raw text.
            _managedFwVersion = module.SelectSingleNode("managedFirmwareVersion").InnerText;

            unprocessedNode = module.SelectSingleNode("application");
            // The application element is required, with a numeric id attribute and all three range
            // children.
            _applicationId = Convert.ToInt32(unprocessedNode.Attributes["id"].InnerText);
            _dwnRange = unprocessedNode.SelectSingleNode("dwnRange").InnerText;
            _uplRange = unprocessedNode.SelectSingleNode("uplRange").InnerText;
            _updRange = unprocessedNode.SelectSingleNode("updRange").InnerText;
        }

        public XmlNode CustomCommands
        {
            get { return _customCommands; }
        }

        public int CurrentId
        {
            get { return _id; }
        }

        public List<string> ModuleId
        {
            get { return _moduleId; }
        }

        public List<string> ConflictId
        {
            get { return _conflictId; }
        }

        public Dictionary<string, string> Icons
        {
            get { return _icons; }
        }

        public Dictionary<string, string> Names
        {
            get { return _names; }
        }

        public Dictionary<string, string> Desc
        {
            get { return _desc; }
        }

        public bool Master
        {
            get { return _master; }
        }

        public string ManagedFirmwareVersion
        {
            get { return _managedFwVersion; }
        }

        public string RebootAfterDownload
        {
            get { return _rebootAfterDownload; }
        }

        public int ApplicationID
        {
            get { return _applicationId; }
        }

        public string DwnRange
        {
            get { return _dwnRange; }
        }

        public string UplRange
        {
            get { return _uplRange; }
        }

        public string UpdRange
        {
            get { return _updRange; }
        }

        public ExtrasDefinition ExtrasDefinition
        {
            get { return _extrasDefinition; }
        }

        /// <summary>
        /// Empty after construction; callers append to it through AddOperation.
        /// </summary>
        public List<ProtocolOperationInfo> Operations
        {
            get { return _operations; }
        }

        public void AddOperation(ProtocolOperationInfo operation)
        {
            _operations.Add(operation);
        }

        public XmlNode UploadInfoNode
        {
            get { return _uploadInfoNode; }
        }

        public Dictionary<string, string> DefaultName
        {
            get { return _defaultName; }
        }
        /// <summary>
        /// Passes the parsed fields to the protocol model and sets IsExecuted to false. Icons,
        /// Names, Desc, DefaultName and Operations are not passed.
        /// </summary>
        public static implicit operator DeviceModule_P(DeviceModule toConvert)
        {
            DeviceModule_P deviceModule_p = new DeviceModule_P
            {
                CustomCommands = toConvert._customCommands,
                Id = toConvert._id,
                Master = toConvert._master,
                ModObjs = toConvert._modObjs,
                UsbVidsPids = toConvert._usbVidsPids,
                ManagedFwVersion = toConvert._managedFwVersion,
                ApplicationId = toConvert._applicationId,
                DwnRange = toConvert._dwnRange,
                UplRange = toConvert._uplRange,
                UpdRange = toConvert._updRange,
                ExtrasDefinition = toConvert._extrasDefinition,
                ModuleId = toConvert._moduleId,
                ConflictId = toConvert._conflictId,
                UploadInfoNode = toConvert._uploadInfoNode,
                IsExecuted = false,
                RebootAfterDownload = toConvert._rebootAfterDownload,
                ManagedBootloader = toConvert._managedBootloader,
                ManagedBootloaderGuid = toConvert._managedBootloaderGuid,
            };
            return deviceModule_p;
        }
    }
}
