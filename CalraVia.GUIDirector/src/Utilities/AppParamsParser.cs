/*
 * Turns an XML application-parameters document into settings that the rest of the application
 * reads from the static AppAttributes and from one DeviceAttributes object per device. ParseDbNode
 * and ParseContentType fill application-wide values. ParseDevices walks each device element and
 * hands it to ParseSingleDevice, which reads extras, director settings, project-file conversion
 * rules, the protocol block, the mandatory download/upload/update ranges and any old project
 * formats. Protocol parsing branches on the lower-cased type attribute to a protocol-specific
 * reader and then finishes with ParseCommonProtocolNode. The project-file extension and conversion
 * readers swallow exceptions and report a bool, while the device, protocol and old-format readers
 * throw BTException, which stops ParseDevices at the failing device.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using System.Linq;

using Microsoft.Win32.SafeHandles;

using CalraVia.Core;
using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;


using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Model;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;

using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Model.Conversion;

using CalraVia.GUIDirector.Managers;
namespace CalraVia.GUIDirector.Utilities
{
    /// <summary>
    /// Holds no state of its own: every parse either returns a built object or writes straight into
    /// AppAttributes, so calling a method twice overwrites the earlier results.
    /// </summary>
    internal static class AppParamsParser
    {

        #region Local Costants

        /// <summary>
        /// Optional child of the protocol node; when present its text becomes BorderLineVersion in
        /// ParseCommonProtocolNode, otherwise that property is left as it was.
        /// </summary>
        private const string _appParamsBorderLineVer = "borderlineVer";

        /// <summary>
        /// Relative XPath selecting every deviceID inside a deviceIDs wrapper; when at least one
        /// matches, the list replaces the single mandatory deviceID child.
        /// </summary>
        private const string _deviceIdsPath = "deviceIDs/deviceID";
        /// <summary>
        /// Each matching modObj text becomes one ObjectModel; finding any of them makes
        /// ParseCommonProtocolNode skip the device-code children.
        /// </summary>
        private const string _modObjsPath = "modObjs/modObj";

        /// <summary>
        /// Read only when no modObj entries exist and the protocol is not modbus; in that case the
        /// node is mandatory.
        /// </summary>
        private const string _deviceCodeEthOpen = "deviceCodeEthOpen";
        /// <summary>
        /// Additionally required, under the same conditions, only for the btesu and pelsario types.
        /// </summary>
        private const string _deviceCodeUSB = "deviceCodeUSB";

        /// <summary>
        /// Protocol type values are compared after Trim and ToLower, so they must stay lower case
        /// to match; e.g. an attribute of " BTEsu3 " selects this case.
        /// </summary>
        private const string _protocolBTEsu2 = "btesu";
        private const string _protocolBTEsu3 = "btesu3";
        /// <summary>
        /// Shares the BTESU3 provider with btesu3 but, unlike it, gets no subnetwork data in
        /// ParseBTEsuProtocolNode.
        /// </summary>
        private const string _protocolBTEsuXP = "btesuxp";
        private const string _protocolPelsario = "pelsario";
        private const string _protocolModbus = "modbus";

        /// <summary>
        /// Tags and attribute read per extension entry by ParseProjectFileExtensions; id, name and
        /// pwd must all be present or the entry is skipped.
        /// </summary>
        private const string _extensionTag = "extension";
        private const string _nameTag = "name";
        private const string _pwdTag = "pwd";
        private const string _idAttribute = "id";

        /// <summary>
        /// Each file2prj element describes one conversion, keyed by its extensionId attribute, with
        /// checkFile, manageFiles and addFiles children.
        /// </summary>
        private const string _file2PrjTag = "file2prj";
        private const string _controlsTag = "controls";
        private const string _controlTag = "control";
        private const string _extensionIdAttribute = "extensionId";
        private const string _checkFileTag = "checkFile";
        private const string _manageFilesTag = "manageFiles";
        private const string _addFilesTag = "addFiles";
        private const string _inputTag = "input";
        private const string _outputTag = "output";
        private const string _dirAttribute = "dir";
        private const string _dirPwdAttribute = "dirPwd";
        private const string _fileTag = "file";
        private const string _keyAttribute = "key";
        private const string _valueAttribute = "value";
        private const string _conversionDefinitionTag = "conversion";
        private const string _typeTag = "type";
        private const string _rulesTag = "rules";

        /// <summary>
        /// Accepted contentType values; ParseContentType maps each one to an application type and a
        /// visual mode.
        /// </summary>
        private const string _visualModeSdc = "sdc";
        private const string _visualModePPManager = "ppmanager";
        private const string _visualModeNothing = "nothing";
        private const string _visualModePPManagerNoDeviceDef = "ppmanagerndd";

        /// <summary>
        /// Attribute names and child tags read from a device's director element.
        /// </summary>
        private const string _appParamsAttributesManageProject = "manageProject";
        private const string _appParamsAttributesUseLocalizer = "useLocalizer";
        private const string _appParamsAttributesPrjFileExtensions = "prjFileExtensions";
        private const string _appParamsAttributesPrjFileConversions = "prjFileConversions";

        /// <summary>
        /// application/dwnRange, application/uplRange and application/updRange under each device
        /// are all mandatory; a missing one throws.
        /// </summary>
        private const string _appParamsApplicationTag = "application";
        private const string _appParamsDwnRangeTag = "dwnRange";
        private const string _appParamsUplRangeTag = "uplRange";
        private const string _appParamsUpdRangeTag = "updRange";

        private const string _defaultWorkingSessionMode = "1";


        /// <summary>
        /// Absolute path from the document root, used both through AppParamsHelper.PropertyParser
        /// and directly on its XmlDocument.
        /// </summary>
        private const string _contentTypePath = "appParams/guiMaster/contentType";
        /// <summary>
        /// In NOTHING mode the img attribute on contentType wins over the separate nothing/img
        /// node.
        /// </summary>
        private const string _nothingImageAttribute = "img";
        private const string _nothingImageNamePath = "appParams/guiMaster/nothing/img";
        #endregion

        #region Internal Methods

        /// <summary>
        /// Fills AppAttributes from the optional db section; each child is copied only when
        /// present, so a missing child keeps whatever value AppAttributes already had rather than
        /// being cleared.
        /// </summary>
        internal static void ParseDbNode(XmlDocument appParams)
        {
            //in any case reset values
            AppAttributes.IsDbBasedApplication = false;

            // A null document or a missing db element leaves the flag false and every other
            // database property untouched.
            if (appParams == null)
            {
                return;
            }

            XmlNode dbRootNode = appParams.SelectSingleNode("appParams/db");

            if (dbRootNode == null)
            {
                return;
            }

            // Set before any child is read, so a db element with no children still marks the
            // application as database based.
            AppAttributes.IsDbBasedApplication = true;

            XmlNode node = dbRootNode.SelectSingleNode("connectionName");
            if (node != null)
            {
                AppAttributes.ConnectionName = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("connectionStr");
            if (node != null)
            {
                AppAttributes.ConnectionStr = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("provider");
            if (node != null)
            {
                AppAttributes.Provider = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("class");
            if (node != null)
            {
                AppAttributes.Class = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("providerMetaDataKey");
            if (node != null)
            {
                AppAttributes.ProviderMetaDataKey = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("databaseVersion");
            if (node != null)
            {
                AppAttributes.DatabaseVersion = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("connIntDBCataloguePath");
            if (node != null)
            {
                AppAttributes.DBCataloguePath = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("connIntDBPrjPath");
            if (node != null)
            {
                AppAttributes.DBPrjPath = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("connIntDBPrj2Path");
            if (node != null)
            {
                AppAttributes.DBPrj2Path = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("connIntPathWorking");
            if (node != null)
            {
                AppAttributes.PathWorking = node.InnerText;
            }

            node = dbRootNode.SelectSingleNode("connIntPathWorking2");
            if (node != null)
            {
                AppAttributes.PathWorking2 = node.InnerText;
            }            
        }

        /// <summary>
        /// Returns true only when at least one extension entry was accepted by
        /// AddProjectFileExtension; e.g. three entries where the second lacks pwd yields two added
        /// and true, while an entry the collection rejects does not count.
        /// </summary>
        internal static bool ParseProjectFileExtensions(XmlNode node, out ProjectFileExtensions prjFileExtensions)
        {
            prjFileExtensions = null;
            if (node == null)
            {
                return false;
            }

            try
            {
                bool found = false;
                // Created before the list check, so a node with no extension children returns
                // false yet leaves an empty collection in the out parameter.
                prjFileExtensions = new ProjectFileExtensions();
                XmlNodeList l = node.SelectNodes(_extensionTag);
                if (l == null || l.Count == 0)
                {
                    return false;
                }

                foreach (XmlNode xn in l)
                {
                    // A missing id attribute or a missing name/pwd child throws a
                    // NullReferenceException here, which only drops this entry.
                    try
                    {
                        string id = xn.Attributes[_idAttribute].Value;
                        string name = xn.SelectSingleNode(_nameTag).InnerText;
                        string pwd = xn.SelectSingleNode(_pwdTag).InnerText;

                        if (prjFileExtensions.AddProjectFileExtension(new ProjectFileExtension()
                            {
                                Id = id,
                                Name = name,
                                Password = pwd
                            }))
                        {
                            found = true;
                        }
                    }
                    catch
                    {
                    }
                }
                return found;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Reads file2prj conversion entries; returns false only for a null node, no file2prj
        /// children or an unexpected outer failure, and returns true even when every entry was
        /// skipped.
        /// </summary>
        internal static bool ParseProjectFileConversion(XmlNode node
            , out ProjectFileConversions projectFileConversions)
        {
            projectFileConversions = null;
            if (node == null)
            {
                return false;
            }

            try
            {
                projectFileConversions = new ProjectFileConversions();
                XmlNodeList l = node.SelectNodes(_file2PrjTag);
                if (l == null || l.Count == 0)
                {
                    return false;
                }

                foreach (XmlNode xn in l)
                {
                    try
                    {
                        if (xn.Attributes == null)
                        {
                            continue;
                        }

                        // A missing extensionId attribute throws and, via the catch below, skips
                        // the entry.
                        string extensionId = xn.Attributes[_extensionIdAttribute].Value;
                        XmlNode xnCheckFile = xn.SelectSingleNode(_checkFileTag);
                        XmlNode xnManageFiles = xn.SelectSingleNode(_manageFilesTag);
                        XmlNode xnAddFiles = xn.SelectSingleNode(_addFilesTag);

                        CheckFile checkFile;
                        ManageFiles manageFiles;
                        AddFiles addFiles;
                        // The && chain short-circuits, so later parsers are not called once one
                        // fails; in effect checkFile is required (ParseCheckFile throws on a null
                        // node), manageFiles is required (ParseManageFiles returns false on null)
                        // and addFiles is optional.
                        if (
                            ParseCheckFile(xnCheckFile, out checkFile)
                            && ParseManageFiles(xnManageFiles, out manageFiles)
                            && ParseAddFiles(xnAddFiles, out addFiles)
                            )
                        {
                            projectFileConversions.AddProjectFileConversion(new ProjectFileConversion()
                                {
                                    ExtensionId = extensionId,
                                    CheckFile = checkFile,
                                    ManageFiles = manageFiles,
                                    AddFiles = addFiles
                                });

                        }
                    }
                    catch
                    {

                    }
                }
                // Callers treat this as success, so ParseSingleDevice may receive an empty
                // collection when all entries were skipped.
                return true;

            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Collects file/output elements into AddFiles; a missing addFiles node yields an empty
        /// collection and true, and only an exception returns false, still with a non-null out
        /// value.
        /// </summary>
        private static bool ParseAddFiles(XmlNode addFilesNode, out AddFiles addFiles)
        {
            addFiles = new AddFiles();
            bool retVal = false;

            try
            {
                if (addFilesNode != null)
                {
                    XmlNodeList outputs = addFilesNode.SelectNodes(_fileTag + "/" + _outputTag);
                    if (outputs != null)
                    {

                        foreach (XmlNode xn in outputs)
                        {
                            if (xn.Attributes == null)
                            {
                                continue;
                            }

                            XmlAttribute xa = xn.Attributes[_dirAttribute];
                            XmlAttribute xaSourceFolderPath = xn.Attributes["sourceFolderPath"];

                            // Both dir and sourceFolderPath are needed; an output with only one of
                            // them is silently ignored.
                            if (xa != null && xaSourceFolderPath != null)
                            {
                                AddFile file = new AddFile(xa.Value, xaSourceFolderPath.Value);
                                addFiles.AddFile(file);
                            }
                        }
                    }
                }
                retVal = true;
            }
            catch
            {
                retVal = false;
            }
            
            return retVal;
            
           
        }

        /// <summary>
        /// Needs a type attribute; the provider is mapped first, then the type-specific reader
        /// runs, then the common reader, so common fields can rely on the type-specific object
        /// already existing.
        /// </summary>
        internal static ProtocolInfos ParseProtocolNode(XmlNode xnProtocol, string cfgRestoreFolder, string deviceFolder
            , out ManagedProtocolProvider managedProtocol)
        {
            try
            {
                XmlAttribute xaProtocolType = xnProtocol.Attributes[_typeTag];

                if (xaProtocolType == null)
                {
                    throw new BTException("type attribute is mandatory for protocol node");
                }

                // Lower-cased once here; both ParseProtocolProvider and the type-specific readers
                // receive this normalised value.
                string protocolType = xaProtocolType.Value.Trim().ToLower();

                // An unknown type maps to Undefined here, but the switch below throws for it
                // anyway.
                managedProtocol = ParseProtocolProvider(protocolType);

                ProtocolInfos protocolInfos;
                switch (protocolType)
                {
                    case _protocolBTEsu2:
                    case _protocolBTEsu3:
                    case _protocolBTEsuXP:
                        protocolInfos = ParseBTEsuProtocolNode(xnProtocol, protocolType, cfgRestoreFolder, deviceFolder);
                        break;
                    case _protocolPelsario:
                        protocolInfos = ParsePelsarioProtocolNode(xnProtocol);
                        break;
                    case _protocolModbus:
                        protocolInfos = ParseModbusProtocolNode(xnProtocol);
                        break;

                    default:
                        throw new BTException(String.Format("protocol {0} not managed", protocolType));
                }

                // Receives the type string because whether deviceCodeUSB is required depends on
                // it.
                ParseCommonProtocolNode(protocolType, xnProtocol, ref protocolInfos);
                return protocolInfos;
            }
            catch (Exception x)
            {
                // BTException messages pass through unchanged; any other failure, such as a
                // NullReferenceException from a missing mandatory child, is replaced by a generic
                // message without the inner exception.
                if (x is BTException)
                {
                    throw x;
                }
                throw new BTException("unable to parse protocol node");
            }
        }

        /// <summary>
        /// Maps a trimmed, lower-cased value to both ApplicationType and VisualMode; e.g. "
        /// PPManager " becomes "ppmanager", giving VC and PP, and any unknown text sets both to
        /// UNDEFINED; a null argument throws at Trim.
        /// </summary>
        private static void ParseContentType(String contentType)
        {
            switch (contentType.Trim().ToLower())
            {
                case _visualModeSdc:
                    AppAttributes.ApplicationType = Core.AppType.DE;
                    AppAttributes.VisualMode = GuiMasterVisualMode.SDC;
                    break;

                case _visualModePPManager:
                    AppAttributes.ApplicationType = Core.AppType.VC;
                    AppAttributes.VisualMode = GuiMasterVisualMode.PP;
                    break;

                case _visualModeNothing:
                    AppAttributes.ApplicationType = Core.AppType.DE;
                    AppAttributes.VisualMode = GuiMasterVisualMode.NOTHING;
                    break;

                case _visualModePPManagerNoDeviceDef:
                    AppAttributes.ApplicationType = Core.AppType.SVM;
                    AppAttributes.VisualMode = GuiMasterVisualMode.PPNDD;
                    break;

                default:
                    AppAttributes.ApplicationType = Core.AppType.UNDEFINED;
                    AppAttributes.VisualMode = GuiMasterVisualMode.UNDEFINED;
                    break;

            }
        }

        /// <summary>
        /// Reads contentType, maps it and rejects unknown values; the image-path lookup runs only
        /// for NOTHING mode, and if neither source exists ImagePath is left unchanged.
        /// </summary>
        internal static void ParseContentType()
        {
            string contentType = AppParamsHelper.PropertyParser.GetProperty(_contentTypePath);

            ParseContentType(contentType);

            if (AppAttributes.ApplicationType == Core.AppType.UNDEFINED
                || AppAttributes.VisualMode == GuiMasterVisualMode.UNDEFINED)
            {
                // The mapping always sets both properties together, so either being UNDEFINED
                // means the text matched no known value.
                throw new BTException("contentType defined in appParams is not correct!!");
            }
            
            if (AppAttributes.VisualMode == GuiMasterVisualMode.NOTHING)
            {
                XmlDocument xdp = AppParamsHelper.PropertyParser.XmlDocument;
                XmlNode xn = xdp.SelectSingleNode(_contentTypePath);

                // Attributes is checked for null before indexing because the indexer returns null
                // only for a missing attribute, not for a missing collection.
                if (xn != null && xn.Attributes != null 
                    && xn.Attributes[_nothingImageAttribute] != null)
                {
                    AppAttributes.ImagePath = xn.Attributes[_nothingImageAttribute].Value;
                    return;
                }

                // Default image name
                if (AppParamsHelper.PropertyParser.ExistNode(_nothingImageNamePath))
                {
                    AppAttributes.ImagePath = AppParamsHelper.PropertyParser.GetProperty(_nothingImageNamePath);
                }
            }
        }

        /// <summary>
        /// Registers one DeviceAttributes per device element; a null node or no device children
        /// does nothing, and an exception from any device stops the loop, leaving earlier devices
        /// already registered.
        /// </summary>
        internal static void ParseDevices(XmlNode xnDevices)
        {
            if (xnDevices != null)
            {
                XmlNodeList deviceList = xnDevices.SelectNodes("device");
                if (deviceList != null)
                {
                    foreach (XmlNode xnDevice in deviceList)
                    {
                        string deviceId;
                        try
                        {
                            // Attributes[...] returns null for a missing id, so InnerText throws
                            // and the catch turns it into the BTException below.
                            deviceId = xnDevice.Attributes[_idAttribute].InnerText;
                        }
                        catch
                        {
                            throw new BTException("The attribute id is mandatory for device tag");
                        }

                        // The id is also handed to ParseSingleDevice, which decodes it through
                        // AppAttributes.ParseDeviceId.
                        AppAttributes.AddDeviceAttribute(deviceId, ParseSingleDevice(xnDevice, deviceId));
                    }
                }
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Always returns true when it returns at all; a null node throws at SelectSingleNode,
        /// which the per-entry catch in ParseProjectFileConversion turns into a skipped entry.
        /// </summary>
        private static bool ParseCheckFile(XmlNode node, out CheckFile checkFile)
        {
            InputFiles inputFiles = ParseInputFiles(node);
            ConversionControls conversionControls = ParseConversionControls(node.SelectSingleNode(_controlsTag));

            checkFile = new CheckFile()
                {
                    InputFiles = inputFiles
                    ,
                    ConversionControls = conversionControls
                };

            return true;
        }

        /// <summary>
        /// A null node gives an empty collection; id is optional per control, but a missing key or
        /// value attribute throws out of this method to the caller's catch.
        /// </summary>
        private static ConversionControls ParseConversionControls(XmlNode node)
        {
            ConversionControls conversionControls = new ConversionControls();
            if (node == null)
            {
                return conversionControls;
            }

            XmlNodeList l = node.SelectNodes(_controlTag);
            foreach (XmlNode controlNode in l)
            {
                conversionControls.AddConversionControl(new XPathControl()
                    {
                        Id = controlNode.Attributes[_idAttribute] == null ? null : controlNode.Attributes[_idAttribute].Value,
                        Key = controlNode.Attributes[_keyAttribute].Value,
                        Value = controlNode.Attributes[_valueAttribute].Value
                    });
            }

            return conversionControls;
        }
        
        /// <summary>
        /// Reads one input element: id is required, the element text is the file name, and
        /// dir/dirPwd are used only when both are present; e.g. dir without dirPwd gives a plain
        /// InputFile.
        /// </summary>
        private static bool ParseInputFile(XmlNode node, out InputFile inputFile)
        {
            inputFile = null;
            if (node == null || node.Attributes == null)
            {
                return false;
            }

            try
            {
                XmlAttribute xaId = node.Attributes[_idAttribute];
                if (xaId == null)
                {
                    // Thrown only so the catch below logs it and returns false; ParseInputFiles
                    // then drops this input and keeps the others.
                    throw new BTException("", string.Format("{0} attribute is mandatory for input file definition",
                        _idAttribute));
                }
                string fileName = node.InnerText;

                XmlAttribute xaDir = node.Attributes[_dirAttribute];
                XmlAttribute xaDirPwd = node.Attributes[_dirPwdAttribute];

                string id = xaId.Value;

                if(xaDir != null && xaDirPwd != null)
                {   
                    inputFile = new InputFile(id, fileName, xaDir.Value, xaDirPwd.Value); 
                    return true;
                }
                
                inputFile = new InputFile(id, fileName);
                return true;
            }
            catch (Exception x)
            {
                LogHelper.LogException(x, "[AppParamsParser][ParseInputFile]");
                return false;
            }
            
        }

        /// <summary>
        /// Both id and dir are optional; the element text is always the file name.
        /// </summary>
        private static bool ParseOutputFile(XmlNode node, out OutputFile outputFile)
        {
            outputFile = null;
            if (node == null)
            {
                return false;
            }

            try
            {
                string fileName = node.InnerText;
                XmlAttribute xaDir= node.Attributes[_dirAttribute];
                XmlAttribute xaId = node.Attributes[_idAttribute];
                string id = xaId == null ? null : xaId.Value;
                if (xaDir != null)
                {
                    outputFile = new OutputFile(id, fileName, xaDir.Value);
                    return true;
                }

                outputFile = new OutputFile(id, fileName);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// A null node returns false, which makes ParseProjectFileConversion skip the whole
        /// conversion entry.
        /// </summary>
        private static bool ParseManageFiles(XmlNode node, out ManageFiles manageFiles)
        {
            manageFiles = null;
            if (node == null)
            {
                return false;
            }

            try
            {
                XmlNodeList l = node.SelectNodes(_fileTag);
                manageFiles = new ManageFiles();
                if (l != null)
                {
                    // ParseManageFile returns true unless it throws, and a throw leaves this loop,
                    // so one bad file element discards every managed file of this conversion.
                    foreach (XmlNode xn in l)
                    {
                        ManageFile manageFile;
                        if (ParseManageFile(xn, out manageFile))
                        {
                            manageFiles.AddManagedFile(manageFile);
                        }
                    }
                }
                return true;

            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Output file and conversion definition may end up null when their child elements are
        /// missing; input files and controls become empty collections instead.
        /// </summary>
        private static bool ParseManageFile(XmlNode node, out ManageFile manageFile)
        {
            InputFiles inputFiles = ParseInputFiles(node);

            OutputFile outputFile;
            // The bool result is ignored, so a missing output element simply leaves OutputFile
            // null.
            ParseOutputFile(node.SelectSingleNode(_outputTag), out outputFile);

            ConversionControls conversionControls = ParseConversionControls(node.SelectSingleNode(_controlsTag));

            ConversionDefinition conversionDefinition = ParseConversionDefinition(node.SelectSingleNode(_conversionDefinitionTag));

            manageFile = new ManageFile()
                             {
                                 ConversionControls = conversionControls,
                                 ConversionDefinition = conversionDefinition,
                                 InputFiles = inputFiles,
                                 OutputFile = outputFile
                             };

            return true;
        }
        
        /// <summary>
        /// Looks only at direct input children; inputs that fail ParseInputFile are left out and
        /// the rest kept in document order.
        /// </summary>
        private static InputFiles ParseInputFiles(XmlNode parentNode)
        {
            InputFiles inputFiles = new InputFiles();
            if (parentNode == null)
            {
                return inputFiles;
            }

            XmlNodeList l = parentNode.SelectNodes(_inputTag);
            if (l != null)
            {
                foreach (XmlNode inputNode in l)
                {
                    InputFile inputFile;
                    if (ParseInputFile(inputNode, out inputFile))
                    {
                        inputFiles.AddInputFile(inputFile);
                    }
                }
            }
            return inputFiles;

        }
  
        /// <summary>
        /// Both type and rules children are needed, otherwise null; Enum.Parse is case sensitive
        /// and throws on an unknown name, which propagates to the caller.
        /// </summary>
        private static ConversionDefinition ParseConversionDefinition(XmlNode node)
        {
            if (node == null)
            {
                return null;
            }

            XmlNode xnType = node.SelectSingleNode(_typeTag);
            XmlNode xnRules = node.SelectSingleNode(_rulesTag);

            if (xnType != null && xnRules != null)
            {
                ConversionDefinitionType type = (ConversionDefinitionType)Enum.Parse(typeof(ConversionDefinitionType), xnType.InnerText);
                return new ConversionDefinition()
                    {
                        ConversionType = type,
                        RulesFile = xnRules.InnerText
                    };
            }
            return null;

        }
        
        /// <summary>
        /// Every version node and all ten ftp credential nodes are mandatory; a missing one throws
        /// a NullReferenceException that ParseProtocolNode rewraps as a generic BTException.
        /// </summary>
        private static BTEsuProtocolInfos ParseBTEsuProtocolNode(XmlNode xnProtocol, string srtType
            , string cfgRestoreFolder, string deviceFolder)
        {
            BTEsuProtocolInfos btesuPI = new BTEsuProtocolInfos();

            btesuPI.Btesu2Ver = xnProtocol.SelectSingleNode("btesu2Ver").InnerText;
            btesuPI.WatershedVer = xnProtocol.SelectSingleNode("watershedVer").InnerText;
            btesuPI.RequestUploadVer = xnProtocol.SelectSingleNode("requestUploadVer").InnerText;
            //default values are the ones defined in PaceMakerTaskPageActivity and XMLUpdateParams.xml
            btesuPI.RetryDelayOnReboot = GetIntProperty(xnProtocol, "tuning/retryDelayOnReboot", 30000);
            btesuPI.RebootMinDelay = GetIntProperty(xnProtocol, "tuning/rebootMinDelay", 180000);

            // Passwords
            btesuPI.Ftp_user_uploadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_uploadCfg").InnerText;
            btesuPI.Ftp_pwd_uploadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_uploadCfg").InnerText;
            btesuPI.Ftp_user_downloadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_downloadCfg").InnerText;
            btesuPI.Ftp_pwd_downloadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_downloadCfg").InnerText;
            btesuPI.Ftp_user_updateFw = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_updateFw").InnerText;
            btesuPI.Ftp_pwd_updateFw = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_updateFw").InnerText;
            btesuPI.Ftp_user_ConfRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_ConfRecovery").InnerText;
            btesuPI.Ftp_pwd_ConfRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_ConfRecovery").InnerText;
            btesuPI.Ftp_user_UpdateRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_UpdateRecovery").InnerText;
            btesuPI.Ftp_pwd_UpdateRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_UpdateRecovery").InnerText;

            // srtType is already lower case, so it compares directly with the constants; btesuxp
            // falls to default and gets no extra fields.
            switch (srtType)
            {
                case _protocolBTEsu3:
                    {
                        // All three subnetwork children are mandatory for btesu3.
                        btesuPI.SetRNDISData(xnProtocol.SelectSingleNode("subnetwork/address").InnerText
                            , xnProtocol.SelectSingleNode("subnetwork/net_mask").InnerText
                            , xnProtocol.SelectSingleNode("subnetwork/host_address").InnerText);
                        break;
                    }
                case _protocolBTEsu2:
                    {
                        // An absent usbVidsPids node gives an empty array; children without a
                        // value attribute contribute null.
                        btesuPI.UsbVIdsPids = GetNodeChildrenAttributeValueList(xnProtocol
                            , "usbVidsPids", "value", null);
                        // Each serial tuning value is -1 when its node is missing or not an
                        // integer, unlike the two tuning values above, which have explicit
                        // defaults.
                        btesuPI.UsbSerialTransferResultTimeoutFactor 
                            = GetIntProperty(xnProtocol, "tuning/usbSerialTransferResultTimeoutFactor");
                        btesuPI.UsbSerialDefaultReadTimeout 
                            = GetIntProperty(xnProtocol, "tuning/usbSerialDefaultReadTimeout");
                        btesuPI.UsbSerialTxDelay = GetIntProperty(xnProtocol, "tuning/usbSerialTxDelay");
                        btesuPI.SerialOpenPortRetry 
                            = GetIntProperty(xnProtocol, "tuning/serialOpenPortRetry");
                        btesuPI.SerialOpenPortDelayOnRetry 
                            = GetIntProperty(xnProtocol, "tuning/serialOpenPortDelayOnRetry");
                        break;
                    }
                default:
                    break;
            }

            // customCheck is optional, but when present its id attribute must parse as an Int32 or
            // the whole protocol parse fails.
            if (xnProtocol.SelectSingleNode("customCheck") != null)
            {
                btesuPI.CustomCheck = Int32.Parse(xnProtocol.SelectSingleNode("customCheck").Attributes["id"].Value);
                if (btesuPI.CustomCheck == (int)CustomBTEsuCheck.EXTRA_SERVICE_PACK)
                {
                    // Path.Combine joins each text with its folder, e.g. "C:\cfg" and "sp.zip"
                    // give "C:\cfg\sp.zip"; a rooted text is returned as it stands.
                    btesuPI.CustomChecksParameters.Add("extraServicePackFileName"
                        , Path.Combine(cfgRestoreFolder, xnProtocol.SelectSingleNode("customCheck/extraServicePackFileName").InnerText));
                    btesuPI.CustomChecksParameters.Add("conf2prj"
                        , Path.Combine(deviceFolder, xnProtocol.SelectSingleNode("customCheck/conf2prj").InnerText));
                    btesuPI.CustomChecksParameters.Add("prj2conf"
                        , Path.Combine(deviceFolder, xnProtocol.SelectSingleNode("customCheck/prj2conf").InnerText));
                }
            }

            return btesuPI;
        }

        /// <summary>
        /// bauderate, deviceAddress, protocolType and confFilePath are mandatory; working-session
        /// passwords are optional and default to an empty dictionary.
        /// </summary>
        private static ModbusProtocolInfos ParseModbusProtocolNode(XmlNode xnProtocol)
        {
            return new ModbusProtocolInfos()
            {
                Bauderate = xnProtocol.SelectSingleNode("bauderate").InnerText,
                DeviceAddress = xnProtocol.SelectSingleNode("deviceAddress").InnerText,
                ProtocolType = xnProtocol.SelectSingleNode("protocolType").InnerText,
                DictWorkingSessionPasswords = ParseWorkingSessionPassword(xnProtocol),
                ConfFilePath = xnProtocol.SelectSingleNode("confFilePath").InnerText
            };
        }

        /// <summary>
        /// Builds a map from each item's ws attribute to its psw attribute, using empty strings for
        /// missing attributes.
        /// </summary>
        private static Dictionary<string, string> ParseWorkingSessionPassword(XmlNode xnProtocol)
        {
            string ws_TagName = "workingSession";
            string ws_psw = "ws";
            string psw = "psw";

            Dictionary<string, string> res = new Dictionary<string, string>();

            try
            {
                XmlNode xnWorkingSession = xnProtocol.SelectSingleNode(ws_TagName);
                if (xnWorkingSession == null) return res;
                XmlNodeList nl = xnWorkingSession.SelectNodes("item");
                foreach (XmlNode node in nl)
                {
                    XmlAttribute key = node.Attributes[ws_psw];
                    XmlAttribute value = node.Attributes[psw];
                    // A duplicate key makes Dictionary.Add throw, and the catch then returns an
                    // empty dictionary; e.g. two items both lacking ws both map to "" and lose
                    // every entry.
                    res.Add(key == null ? string.Empty : key.Value
                        , value == null ? string.Empty : value.Value);
                }

                return res;
            }
            catch
            {
                return new Dictionary<string, string>();
            }
        }

        /// <summary>
        /// managedBootloader is mandatory and must name a BootLoaderId member; the GUID is optional
        /// and left unset when absent.
        /// </summary>
        private static PELSARIOProtocolInfos ParsePelsarioProtocolNode(XmlNode xnProtocol)
        {
            PELSARIOProtocolInfos pelsarioPI = new PELSARIOProtocolInfos();

            pelsarioPI.BootloaderToolId = (BootLoaderId)Enum.Parse(typeof(BootLoaderId),
                xnProtocol.SelectSingleNode("managedBootloader").InnerText);
            XmlNode xn = xnProtocol.SelectSingleNode("managedBootloaderGuid");
            if (xn != null)
            {
                pelsarioPI.BootloaderGuid = xn.InnerText;
            }
            pelsarioPI.UsbVIdsPids = GetNodeChildrenAttributeValueList(xnProtocol
                , "usbVidsPids", "value", null);
            return pelsarioPI;
        }

        /// <summary>
        /// Fills fields shared by all protocols, after the type-specific reader; Modbus skips the
        /// object-model, device-code and password part entirely.
        /// </summary>
        private static void ParseCommonProtocolNode(string strType, XmlNode xnProtocol
            , ref ProtocolInfos protocolInfos)
        {
            List<ObjectModel> objModels;
            List<string> deviceIds;

            if (!(protocolInfos is ModbusProtocolInfos))
            {
                // A modObj list takes precedence: device codes are read only when none is present.
                if (ParseObjectModels(xnProtocol, out objModels))
                {
                    protocolInfos.ObjectModelList = objModels;
                }
                else
                {
                    protocolInfos.DeviceCodeEthOpen = xnProtocol.SelectSingleNode(_deviceCodeEthOpen).InnerText;
                    switch (strType)
                    {
                        case _protocolBTEsu2:
                        case _protocolPelsario:
                            protocolInfos.DeviceCodeUSB = xnProtocol.SelectSingleNode(_deviceCodeUSB).InnerText;
                            break;
                    }
                }

                // All four password children are mandatory for non-Modbus protocols.
                protocolInfos.ConfPwd = xnProtocol.SelectSingleNode("passwords/confPwd").InnerText;
                protocolInfos.DefaultPwd = xnProtocol.SelectSingleNode("passwords/defaultPwd").InnerText;
                protocolInfos.ExtraPwd = xnProtocol.SelectSingleNode("passwords/extraPwd").InnerText;
                protocolInfos.ServicePackPassword = xnProtocol.SelectSingleNode("passwords/zipFrwPassword").InnerText;
            }

            // The single deviceID child is mandatory only when no deviceIDs list exists.
            if (ParseDeviceIds(xnProtocol, out deviceIds))
            {
                protocolInfos.DeviceIdList = deviceIds;
            }
            else
            {
                protocolInfos.DeviceID = xnProtocol.SelectSingleNode("deviceID").InnerText;
            }


            protocolInfos.ManagedFirmwareVersion = xnProtocol.SelectSingleNode("managedFirmwareVersion").InnerText;
            protocolInfos.DeviceFriendlyName = xnProtocol.SelectSingleNode("deviceFriendlyName").InnerText;
            // A missing or non-integer node reaches Enum.Parse as "-1"; numeric strings are
            // accepted by Enum.Parse even when no member has that value.
            protocolInfos.SupportedProtocols 
                = ParseSupportedProtocols(GetIntProperty(xnProtocol, "supportedProtocols"));

            XmlNode xnBorderLine = xnProtocol.SelectSingleNode(_appParamsBorderLineVer);
            if (xnBorderLine != null)
            {
                protocolInfos.BorderLineVersion = xnBorderLine.InnerText;
            }
        }

        /// <summary>
        /// btesu3 and btesuxp both map to BTESU3; any unknown text maps to Undefined.
        /// </summary>
        private static ManagedProtocolProvider ParseProtocolProvider(string protocolProvider)
        {
            switch (protocolProvider)
            {
                case _protocolBTEsu3:
                case _protocolBTEsuXP:
                    return ManagedProtocolProvider.BTESU3;
                case _protocolBTEsu2:
                    return ManagedProtocolProvider.BTESU2;
                case _protocolPelsario:
                    return ManagedProtocolProvider.PELSARIO;
                case _protocolModbus:
                    return ManagedProtocolProvider.MODBUS;
                default:
                    return ManagedProtocolProvider.Undefined;
            }
        }

        /// <summary>
        /// Returns false with a null list for a null node or no modObj elements; otherwise one
        /// ObjectModel per element, in document order.
        /// </summary>
        private static bool ParseObjectModels(XmlNode xnProtocol, out List<ObjectModel> objModels)
        {
            objModels = null;

            if (xnProtocol == null)
            {
                return false;
            }

            XmlNodeList l = xnProtocol.SelectNodes(_modObjsPath);
            if (l == null || l.Count == 0)
            {
                return false;
            }

            objModels = new List<ObjectModel>();
            foreach (XmlNode xn in l)
            {
                objModels.Add(ObjectModel.FromValue(xn.InnerText));
            }

            return true;
        }

        /// <summary>
        /// Same pattern for device ids: false and null when none exist, otherwise the texts in
        /// document order.
        /// </summary>
        private static bool ParseDeviceIds(XmlNode xnProtocol, out List<string> deviceIds)
        {
            deviceIds = null;

            if (xnProtocol == null)
            {
                return false;
            }

            XmlNodeList l = xnProtocol.SelectNodes(_deviceIdsPath);
            if (l == null || l.Count == 0)
            {
                return false;
            }

            deviceIds = new List<string>();
            foreach (XmlNode xn in l)
            {
                deviceIds.Add(xn.InnerText);
            }

            return true;
        }

        /// <summary>
        /// The initial value is used only for its type; e.g. val 3 becomes "3", which Enum.Parse
        /// turns into the member with value 3.
        /// </summary>
        private static SupportedProtocol ParseSupportedProtocols(int val)
        {
            SupportedProtocol sp = SupportedProtocol.UNDEFINED;
            sp = (SupportedProtocol)Enum.Parse(sp.GetType(), val.ToString());
            return sp;
        }

        /// <summary>
        /// version/leaf and an integer version/vv are required; prj children become
        /// OldProjectPrjFile entries, xtz children need a dir attribute, other element names are
        /// ignored, and any failure is rethrown as BTException with the cause attached.
        /// </summary>
        private static OldProjectFormat ParseOldProjectFormat(XmlNode oldFormatNode)
        {
            try
            {
                string oldLeaf = oldFormatNode.SelectSingleNode("version/leaf").InnerText;
                string oldVV = oldFormatNode.SelectSingleNode("version/vv").InnerText;

                OldProjectFormat oprjf = new OldProjectFormat(oldLeaf, int.Parse(oldVV));

                XmlNode xnFiles = oldFormatNode.SelectSingleNode("files");

                foreach (XmlNode xn in xnFiles.ChildNodes)
                {
                    // Skips comments, text and whitespace nodes so only elements are matched by
                    // name.
                    if (xn.NodeType == XmlNodeType.Element)
                    {
                        if (xn.Name == "prj")
                        {
                            oprjf.AddPrjFile(new OldProjectPrjFile(xn.InnerText));
                        }

                        if (xn.Name == "xtz")
                        {
                            oprjf.AddPrjFile(new OldProjectExtraFile(xn.InnerText, xn.Attributes["dir"].Value));
                        }
                    }
                }

                return oprjf;
            }
            catch (Exception x)
            {
                throw new BTException("", "Unable parsing OldProjectFormat node", x);
            }
        }
        
        /// <summary>
        /// Builds one device's attributes; a null node returns null, and a missing range node or a
        /// failing protocol or old-format parse throws out to ParseDevices.
        /// </summary>
        private static DeviceAttributes ParseSingleDevice(XmlNode xnDevice, string deviceId)
        {
            if (xnDevice != null)
            {
                int devType, hwVer, plantType;
                AppAttributes.ParseDeviceId(deviceId, out devType, out hwVer, out plantType);
                DeviceAttributes singleDevAttribs = new DeviceAttributes(deviceId, devType, hwVer, plantType);

                XmlAttribute xaFolder = xnDevice.Attributes["folder"];
                // Without a folder attribute, the folder name falls back to the device type
                // decoded from the id.
                singleDevAttribs.FolderName = xaFolder == null ? singleDevAttribs.DeviceType.DeviceType
                    : xaFolder.Value;

                /*  Extras init must be done before fields parsing!
                 *  Parsed extras can overwrite some default ones.
                 */
                singleDevAttribs.InitDefaultExtras();

                XmlNode xn = xnDevice.SelectSingleNode("extra");
                if (xn != null)
                {
                    singleDevAttribs.ExtrasDefinition
                        = ExtraDefinitionParser.ParseExtraDefinition(xn);
                }

                xn = xnDevice.SelectSingleNode("sdc/xml");
                if (xn != null)
                {
                    singleDevAttribs.SdcXmlFileName = xn.InnerText;
                }

                xn = xnDevice.SelectSingleNode("director");
                if (xn != null)
                {
                    // false is passed as the default used for each of these two attributes.
                    singleDevAttribs.LocalizerPresent = XmlPropertiesFileParser
                        .GetAttributeValueFromXMLNode(xn, _appParamsAttributesUseLocalizer
                        , false);

                    singleDevAttribs.ManageProjectFile = XmlPropertiesFileParser
                        .GetAttributeValueFromXMLNode(xn, _appParamsAttributesManageProject
                        , false);

                    XmlNode xnPrjFileExtensions = xn.SelectSingleNode(_appParamsAttributesPrjFileExtensions);
                    ProjectFileExtensions prjFileExtensions = null;
                    
                    bool prjFileExtensionsFromAppParams
                        = ParseProjectFileExtensions(xnPrjFileExtensions, out prjFileExtensions);

                    singleDevAttribs.ConversionManager = new ConversionManager();
                    // When at least one structured extension was accepted it is used; otherwise
                    // the raw text of prjFileExtensions is kept as CustomFileExtensions, or null
                    // when the element is absent.
                    if (prjFileExtensionsFromAppParams)
                    {
                        singleDevAttribs.ConversionManager.ManagedExtension = prjFileExtensions;
                    }
                    else
                    {
                        singleDevAttribs.ConversionManager.CustomFileExtensions 
                            = xnPrjFileExtensions != null ? xnPrjFileExtensions.InnerText : null;
                    }

                    
                    XmlNode xnPrjFileConversions = xn.SelectSingleNode(_appParamsAttributesPrjFileConversions);
                    ProjectFileConversions prjFileConversions = null;
                    bool prjFileConversionsFromAppParams
                        = ParseProjectFileConversion(xnPrjFileConversions, out prjFileConversions);
                    // Assigned even when the collection is empty, since the parser returns true
                    // once any file2prj element exists.
                    if (prjFileConversionsFromAppParams)
                    {
                        singleDevAttribs.ConversionManager.ProjectFileConversions = prjFileConversions;
                    }
                    
                    XmlNode xnItem = xn.SelectSingleNode("svm/xml");
                    
                    if (xnItem != null)
                    {
                        singleDevAttribs.SvmXmlFileName = xnItem.InnerText;
                    }

                    // These two fall back to an empty string, while the language-group paths
                    // further down fall back to null.
                    xnItem = xn.SelectSingleNode("prjConversion/conf2prj");
                    singleDevAttribs.Conf2PrjFileName = xnItem != null ? xnItem.InnerText : string.Empty;

                    xnItem = xn.SelectSingleNode("prjConversion/prj2conf");
                    singleDevAttribs.Prj2ConfFileName = xnItem != null ? xnItem.InnerText : string.Empty;

                    xnItem = xn.SelectSingleNode("txtConversion/prj2txt");
                    // XDocument.Parse of OuterXml yields a standalone document whose root is the
                    // prj2txt element itself.
                    singleDevAttribs.TxtConversionNodeDwn = xnItem != null ? XDocument.Parse(xnItem.OuterXml) : null;

                    xnItem = xn.SelectSingleNode("txtConversion/txt2prj");
                    singleDevAttribs.TxtConversionNodeUp = xnItem != null ? XDocument.Parse(xnItem.OuterXml) : null;

                    // Each XPath below has a built-in default used when the director element omits
                    // it.
                    xnItem = xn.SelectSingleNode("projectNameXPath");
                    singleDevAttribs.ProjectNamePath = xnItem != null ? xnItem.InnerText
                        : "configurator/setup/projectName";

                    xnItem = xn.SelectSingleNode("deviceLangXPath");
                    singleDevAttribs.DeviceLangPath = xnItem != null ? xnItem.InnerText
                        : "configurator/setup/device/lang";

                    // These language-group paths have no default and stay null when absent.
                    xnItem = xn.SelectSingleNode("LangGroupXPath");
                    singleDevAttribs.LanguageGroupPath = xnItem != null ? xnItem.InnerText : null;

                    xnItem = xn.SelectSingleNode("LangVVXPath");
                    singleDevAttribs.LangGroupVVPath = xnItem != null ? xnItem.InnerText : null;
                    
                    xnItem = xn.SelectSingleNode("LangRRXPath");
                    singleDevAttribs.LangGroupRRPath = xnItem != null ? xnItem.InnerText : null;

                    xnItem = xn.SelectSingleNode("LangBBXPath");
                    singleDevAttribs.LangGroupBBPath = xnItem != null ? xnItem.InnerText : null;

                    xnItem = xn.SelectSingleNode("LangNumXPath");
                    singleDevAttribs.LanguageNumPath = xnItem != null ? xnItem.InnerText : null;

                    xnItem = xn.SelectSingleNode("timeZoneXPath");
                    singleDevAttribs.TimeZonePath = xnItem != null ? xnItem.InnerText 
                        : "configurator/setup/clock/timezone";

                    // DeviceTypeValue is set only when the node carries a value attribute; without
                    // the node only the default path is set.
                    xnItem = xn.SelectSingleNode("deviceTypeXPath");
                    if (xnItem != null)
                    {
                        singleDevAttribs.DeviceTypePath = xnItem.InnerText;
                        if (xnItem.Attributes != null && xnItem.Attributes["value"] != null)
                        {
                            singleDevAttribs.DeviceTypeValue = xnItem.Attributes["value"].Value;
                        }
                    }
                    else
                    {
                        singleDevAttribs.DeviceTypePath = "project/device/model";
                    }

                    // Entrance-panel and handset address paths, each with its own default under
                    // project/device/ip_vdes.
                    xnItem = xn.SelectSingleNode("PEEnabledXPath");
                    singleDevAttribs.PEEnabledPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/entrance_panels/enabled";

                    xnItem = xn.SelectSingleNode("PEBaseAddressXPath");
                    singleDevAttribs.PEBaseAddressPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/base_address/entrance_panels_system";

                    xnItem = xn.SelectSingleNode("PELowAddressXPath");
                    singleDevAttribs.PELowAddressPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/entrance_panels/low_address";

                    xnItem = xn.SelectSingleNode("PEHighAddressXPath");
                    singleDevAttribs.PEHighAddressPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/entrance_panels/high_address";

                    xnItem = xn.SelectSingleNode("PIEnabledXPath");
                    singleDevAttribs.PIEnabledPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/handsets/enabled";

                    xnItem = xn.SelectSingleNode("PIBaseAddressXPath");
                    singleDevAttribs.PIBaseAddressPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/base_address/handsets_system";

                    xnItem = xn.SelectSingleNode("PILowAddressXPath");
                    singleDevAttribs.PILowAddressPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/handsets/low_address";

                    xnItem = xn.SelectSingleNode("PIHighAddressXPath");
                    singleDevAttribs.PIHighAddressPath = xnItem != null ? xnItem.InnerText
                        : "project/device/ip_vdes/handsets/high_address";
                }
                
                xn = xnDevice.SelectSingleNode("protocol");
                if (xn != null)
                {
                    ManagedProtocolProvider managedProtocol;
                    // Uses the device's CfgRestoreFolder and DeviceFolder for the custom-check
                    // file paths; any BTException here propagates and aborts this device.
                    ProtocolInfos protocolInfos = ParseProtocolNode(xn, singleDevAttribs.CfgRestoreFolder
                        , singleDevAttribs.DeviceFolder, out managedProtocol);
                    singleDevAttribs.ProtocolInformations = protocolInfos;
                    singleDevAttribs.Protocol = managedProtocol;
                    // Copied so the device exposes the protocol's friendly name directly.
                    singleDevAttribs.DeviceFriendlyName = protocolInfos.DeviceFriendlyName;
                }

                xn = xnDevice.SelectSingleNode("customCommands/upload");
                if (xn != null)
                {
                    singleDevAttribs.UploadInfoNode = xn;
                }

                xn = xnDevice.SelectSingleNode("dllCommandExtension");
                if (xn != null)
                {
                    singleDevAttribs.DllCommandExtension = xn.InnerText;
                }

                // Set the download range
                string path = string.Format("{0}/{1}", _appParamsApplicationTag, _appParamsDwnRangeTag);
                // {0} receives the relative path and {1} the decoded device type, e.g. "The
                // attribute application/dwnRange of device X is not present in appParams".
                string message = "The attribute {0} of device {1} is not present in appParams";
                xn = xnDevice.SelectSingleNode(path);
                if (xn != null)
                {
                    singleDevAttribs.DwnRange = xn.InnerText;
                }
                else
                {
                    throw new BTException(string.Format(message, path, singleDevAttribs.DeviceType.DeviceType));
                }

                // Set the upload range
                path = string.Format("{0}/{1}", _appParamsApplicationTag, _appParamsUplRangeTag);
                xn = xnDevice.SelectSingleNode(path);
                if (xn != null)
                {
                    singleDevAttribs.UplRange = xn.InnerText;
                }
                else
                {
                    throw new BTException(string.Format(message, path, singleDevAttribs.DeviceType.DeviceType));
                }
                
                // Set the update range
                path = string.Format("{0}/{1}", _appParamsApplicationTag, _appParamsUpdRangeTag);
                xn = xnDevice.SelectSingleNode(path);
                if (xn != null)
                {
                    singleDevAttribs.UpdRange = xn.InnerText;
                }
                else
                {
                    throw new BTException(string.Format(message, path, singleDevAttribs.DeviceType.DeviceType));
                }

                // Optional; each format element is parsed in order and a bad one throws, aborting
                // the device.
                xn = xnDevice.SelectSingleNode("oldProjectsFormats");
                if (xn != null)
                {
                    XmlNodeList xnlFormats = xn.SelectNodes("format");
                    if (xnlFormats != null)
                    {
                        foreach (XmlNode format in xnlFormats)
                        {
                            OldProjectFormat oprjf = ParseOldProjectFormat(format);

                            if (oprjf != null)
                            {
                                singleDevAttribs.OldProjectFormats.Add(oprjf);
                            }
                        }
                    }
                }
                return singleDevAttribs;
            }
            return null;
        }

        #region Utilities
        /// <summary>
        /// If missing or wrong format returns -1
        /// </summary>
        /// <param name="xnParent"></param>
        /// <param name="nodeName"></param>
        /// <returns></returns>
        private static int GetIntProperty(XmlNode xnParent, string nodeName)
        {
            return GetIntProperty(xnParent, nodeName, -1);
        }

        /// <summary>
        /// Returns defVal when the child is missing, when SelectSingleNode throws, or when the text
        /// is not an integer.
        /// </summary>
        private static int GetIntProperty(XmlNode xnParent, string childNodeName, int defVal)
        {
            int retVal = defVal;

            string strValue;

            try
            {
                if (xnParent.SelectSingleNode(childNodeName) != null)
                {
                    strValue = xnParent.SelectSingleNode(childNodeName).InnerText;
                }
                else
                {
                    return retVal;
                }
            }
            catch
            {
                return retVal;
            }

            return GetIntPropertyValue(strValue, defVal);
        }

        private static int GetIntPropertyValue(string strValue, int defVal)
        {
            int retVal;

            // int.TryParse accepts leading and trailing whitespace and a sign, so " 42 " gives 42
            // while "3.5" or "abc" gives defVal.
            if (int.TryParse(strValue, out retVal))
            {
                return retVal;
            }

            return defVal;
        }

        /// <summary>
        /// Returns one entry per non-comment child of the node at xPath, in document order, using
        /// the attribute value or defaultValue; a missing node gives an empty array, never null.
        /// </summary>
        private static string[] GetNodeChildrenAttributeValueList(XmlNode xnParent
            , string xPath, string attributeName, string defaultValue)
        {
            XmlNode xnRoot = xnParent.SelectSingleNode(xPath);
            if (xnRoot == null)
            {
                return new string[0];
            }

            XmlNodeList xnList = xnRoot.ChildNodes;
            var strList = new List<string>();

            foreach (XmlNode xn in xnList)
            {
                if (xn.NodeType != XmlNodeType.Comment)
                {
                    strList.Add(
                        xn.Attributes[attributeName] != null ? xn.Attributes[attributeName].Value
                        : defaultValue);
                }
            }
            return strList.ToArray();
        }
        #endregion

        #endregion

    }
}
