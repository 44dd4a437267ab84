/*
 * Keeps one process-wide helper that builds a MultiDeviceInfo describing the target devices and
 * their protocol operations, then passes it to a ProtocolManagerGUI that runs those operations
 * through its GUI or in the background. Callers first use one of the Initialize methods, each of
 * which replaces the shared MultiDeviceInfo. They then call UploadConfiguration,
 * DownloadConfiguration, RequestDeviceInfos or UpdateFwWorkingMode, and all four run the same GUI
 * flow over that set. After an upload, each device whose operations all succeeded has its received
 * files staged in a temp folder, converted, and written back into the plant data flow.
 * Protocol-specific steps go to a ProtocolManagerBase chosen per device from
 * DeviceAttributes.Protocol, and protocol notifications are re-raised through the static
 * ProtocolEventRaised event.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Model;
using CalraVia.GUIDirector.Protocol.ProtocolManagers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using CalraVia.Protocol.ProtocolManager.GUI;
using System.IO;

namespace CalraVia.GUIDirector.Protocol
{
    internal class ProtocolHelperMultiConfigurator
    {
        #region Fileds 

        /// <summary>
        /// GetInstance creates this lazily under _lockObj, and ReleaseInstance clears it so the
        /// next GetInstance builds a fresh instance, which reloads the XML configuration.
        /// </summary>
        private static ProtocolHelperMultiConfigurator _instance;
        /// <summary>
        /// Created once in the constructor and reused by every GUI and background launch; only
        /// Dispose releases it.
        /// </summary>
        private readonly ProtocolManagerGUI _protocolManager;
        /// <summary>
        /// ResetMultiDeviceInfo replaces this object rather than clearing it. The instance built in
        /// the constructor gets no ManagedProtocolProviderId or ProvidersConfiguration, so those
        /// are only set after the first reset.
        /// </summary>
        private MultiDeviceInfo _multiDeviceInfo;
        /// <summary>
        /// The "components" node is read once at construction and copied into each new
        /// MultiDeviceInfo by ResetMultiDeviceInfo.
        /// </summary>
        private XmlNode _providersConfiguration;
        private static readonly Object _lockObj = new Object();

        #endregion
        
        #region Properties 

        /// <summary>
        /// The event is static, so subscribers stay attached across ReleaseInstance and later
        /// instances.
        /// </summary>
        internal static event ProtocolEventRaisedHandler ProtocolEventRaised;

        internal MultiDeviceInfo MultiDeviceInfo
        {
            get { return _multiDeviceInfo; }
        }

        #endregion
        
        #region Methods

        #region Singleton 

        /// <summary>
        /// The lock means concurrent first calls build only one instance. If the constructor throws
        /// (for example, the configuration file cannot be loaded), _instance stays null and the
        /// next call tries again.
        /// </summary>
        internal static ProtocolHelperMultiConfigurator GetInstance()
        {
            lock (_lockObj)
            {
                return _instance ?? (_instance = new ProtocolHelperMultiConfigurator());
            }
        }

        /// <summary>
        /// Disposes the owned protocol manager and then drops the reference.
        /// </summary>
        internal static void ReleaseInstance()
        {
            if (_instance != null) _instance.Dispose();
            _instance = null;
        }

        /// <summary>
        /// The notification handler is wired before anything else, so events from the protocol
        /// manager reach ProtocolEventRaised for the whole lifetime of the instance.
        /// </summary>
        private ProtocolHelperMultiConfigurator()
        {
            _protocolManager = new ProtocolManagerGUI();
            _protocolManager.NotifyToVC3 += _protocolManager_NotifyToVC3;

            _multiDeviceInfo = new MultiDeviceInfo();
            _multiDeviceInfo.DebugMode = GlobalProperties.GetDebugMode();

            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.ProtocolManagerConfPath));
            // SelectSingleNode returns null when the document root is not named "components", and
            // that null is then passed on to every reset MultiDeviceInfo.
            _providersConfiguration = doc.SelectSingleNode(@"components");
        }

        #endregion

        #region Operations for MultiDevices

        internal void AddSingleDeviceInfo(SingleDeviceInfo singleDeviceInfo)
        {
            if (_multiDeviceInfo != null)
                _multiDeviceInfo.AddDevice(singleDeviceInfo);
        }

        /// <summary>
        /// Every Initialize method calls this first, so devices and operations from the previous
        /// run do not carry over.
        /// </summary>
        internal void ResetMultiDeviceInfo()
        {
            _multiDeviceInfo = new MultiDeviceInfo();
            _multiDeviceInfo.ManagedProtocolProviderId = AppAttributes.ManagedProtocolProviderId;
            _multiDeviceInfo.ProvidersConfiguration = _providersConfiguration;
            _multiDeviceInfo.DebugMode = GlobalProperties.GetDebugMode();
        }

        internal void Dispose()
        {
            if (_protocolManager != null)
                _protocolManager.Dispose();
        }

        /// <summary>
        /// Copies identity and channel details from a plant Device into the protocol-specific
        /// device info. On the upload path the guid passed in is Guid.Empty.
        /// </summary>
        private static void SetCommonSingleDeviceInfoProperties(EvolutedDevice singleDeviceInfo, Guid guid, string macAddress, string ipAddress, string passwordOpen, string servicePackFullPath)
        {
            singleDeviceInfo.Guid = guid;
            singleDeviceInfo.ChannelInfo.MacAddress = macAddress;
            singleDeviceInfo.ChannelInfo.IpAddress = ipAddress;
            singleDeviceInfo.ChannelInfo.OpenPassword = passwordOpen;
            singleDeviceInfo.ServicePackFullPath = servicePackFullPath;
        }

        /// <summary>
        /// Runs the GUI flow first, then post-processes the devices whatever the flow result was.
        /// Devices whose operations did not all succeed are skipped. The return value reflects only
        /// the GUI flow. projectXml is set only in mono-configurator mode, and with several devices
        /// the last one processed wins.
        /// </summary>
        internal bool UploadConfiguration(Control parent,
            DataFlow.PlantDataFlowHelper plantDataFlowHelper, out XmlDocument projectXml)
        {
            projectXml = null;

            var operationResult = ExecGuiOperation(parent);

            foreach (var sdi in MultiDeviceInfo.DeviceInfos)
            {
                if (!sdi.AllOperationsCompletedWithSuccess())
                    continue;

                // Each device gets its own temp folder, which the finally block deletes even if a
                // step throws. The exception still propagates, so the remaining devices are not
                // processed.
                string tmpFolder = AppFolderManager.CreateMyTempFolderName();

                try
                {
                    BTUtil.CreateFolder(tmpFolder);

                    var guid = sdi.Guid;

                    var dataFlowManager = plantDataFlowHelper.GetDeviceDataFlowHelper(guid);
                    var devAttributes = dataFlowManager.GetDeviceAttributes();

                    var protocolManagerBase =
                        GetProtocolManagerBaseInstance(devAttributes);

                    var uploadOperation = ProtocolManagerBase.GetOperationInfoByType(sdi.Operations, OperationType.Upload)
                        as FileBasedOperationInfo;
                    
                    BTFileInfo tmpInfo = null;

                    // The Configuration-type entry, or the one with Dir "0", is kept aside as the
                    // project file and not copied; if several match, the last one wins. Every
                    // other received file is copied by file name into the temp folder, overwriting
                    // an earlier file with the same name.
                    foreach (BTFileInfo desBtFileInfo in uploadOperation.FileListRx)
                    {

                        if (desBtFileInfo.FileType == BTFileInfo.BTFileType.Configuration || desBtFileInfo.ExtraXmlInfo.Dir == "0")
                        {
                            tmpInfo = desBtFileInfo;
                            continue;
                        }
                        
                        var filename = Path.GetFileName(desBtFileInfo.FullPath);
                        var xtzPath = Path.Combine(tmpFolder, filename);

                        File.Copy(desBtFileInfo.FullPath, xtzPath, true);

                    }

                    //project
                    if (tmpInfo == null)
                        throw new BTException(@"", @"cannot find project file into uploaded files!");

                   

                    // Renames only the files present at this point, which are the copied ones; the
                    // project extra built below is added afterwards and keeps its own name.
                    RenameExtrasWithDir(tmpFolder);
                    XmlDocument projectXmlConvertedByProtocol;
                    // Pipeline order: the protocol extracts the project XML, the upload XML
                    // conversion runs, the result is repackaged as a project extra in tmpFolder,
                    // and the data flow folders are then filled from every extra in that folder.
                    protocolManagerBase.ExtractConfExtraContent(tmpInfo, out projectXmlConvertedByProtocol);


                    XmlDocument projectXmlConverted;
                    ConversionsRunner.ExecXmlConversion(devAttributes, ConversionsRunner.ConversionType.Upload,
                        projectXmlConvertedByProtocol, out projectXmlConverted);

                    CreateProjectExtra(tmpFolder, projectXmlConverted, dataFlowManager.GetProjectExtraDir);

                    dataFlowManager.FillDataFlowFoldersFromProjectExtras(tmpFolder);

                    //execute txt conversion
                    ConversionsRunner.ExecTxtConversionForUpload(dataFlowManager, devAttributes);

                    if (AppAttributes.IsMonoConfigurator())
                    {
                        projectXml = dataFlowManager.GetProjectXml();
                    }
                }
                finally
                {
                    BTUtil.SafeDeleteDirectory(tmpFolder);
                }
            }

            return operationResult;
        }

       
        /// <summary>
        /// DownloadConfiguration, RequestDeviceInfos and UpdateFwWorkingMode all run the same GUI
        /// flow. Which operation executes depends only on the operation infos the preceding
        /// Initialize call added to the MultiDeviceInfo.
        /// </summary>
        internal void DownloadConfiguration(Control parent, out bool operationCorrectlyCompleted)
        {
            operationCorrectlyCompleted = ExecGuiOperation(parent);
        }

        internal void RequestDeviceInfos(Control parent, out bool operationCorrectlyCompleted)
        {
            operationCorrectlyCompleted = ExecGuiOperation(parent);
        }

        internal void UpdateFwWorkingMode(Control parent, out bool operationCorrectlyCompleted)
        {
            operationCorrectlyCompleted = ExecGuiOperation(parent);
        }

        /// <summary>
        /// Reads each .xtz file's extra XML info and renames the file to its Dir value; for
        /// example, a file whose Dir is "3" becomes "3.xtz". The file list is captured before any
        /// rename, so renamed files are not visited twice.
        /// </summary>
        private static void RenameExtrasWithDir(string path)
        {
            var dInfo = new DirectoryInfo(path);
            var xtzFiles = dInfo.GetFiles("*.xtz");
            foreach (var xtzFile in xtzFiles)
            {
                var info = ExtraFileManager.GetExtraXmlInfo(@"btxtrpsw", xtzFile.FullName);
                
                var dir = info.Dir;

                var newName = Path.Combine(path, string.Format("{0}.xtz", dir));
                File.Move(xtzFile.FullName, newName);
            }
        }

        /// <summary>
        /// Writes project.xml into a random subfolder of tmpFolder, for example
        /// tmpFolder/123456/&lt;projectExtraDir&gt;/project.xml. It then builds the extra file from
        /// that folder into tmpFolder and deletes the random subfolder, so only the built extra
        /// remains next to the renamed .xtz files.
        /// </summary>
        private static void CreateProjectExtra(string tmpFolder, XmlDocument projectXml, string projectExtraDir)
        {
            
            // Random.Next yields a non-negative int, so the subfolder name is a plain number.
            string extraSuperDir = Path.Combine(tmpFolder, new Random().Next().ToString());
            string extraDir = Path.Combine(extraSuperDir, projectExtraDir);
            try
            {   
                //crea dalvik_project sotto BTExchange/tmp/Public/Power_Projects                   
                BTUtil.CreateFolder(extraSuperDir);
                BTUtil.CreateFolder(extraDir);

                //buildo project.xml
                string prjPath = Path.Combine(extraDir, @"project.xml");
                projectXml.Save(prjPath);

                ExtraFileManager.BuildExtraFile(extraDir, tmpFolder, @"btxtrpsw", projectExtraDir);
            }
            finally
            {

                if (Directory.Exists(extraSuperDir))
                    BTUtil.SafeDeleteDirectory(extraSuperDir);
            }
        }
      

        #endregion

        #region Operations for Single Device


        /// <summary>
        /// Rejects Download, which needs the per-device data flow. Every device gets the same
        /// deviceAttributes and a null project map. Because the attributes branch in
        /// InitializeSingleDeviceInfo never reads device.Guid, each device info ends up with
        /// Guid.Empty.
        /// </summary>
        internal void InitializeMultiDeviceInfo(ICollection<Device> devices,
            OperationType operationType, DeviceAttributes deviceAttributes,
            PlantDataFlowHelper plantDataFlowHelper)
        {
            if (operationType == OperationType.Download)
                throw new BTException(@"CALL InitializeMultiDeviceInfoForDownload METHOD FOR DOWNLOAD!!");

            //it is mandatory in upload
            ResetMultiDeviceInfo();

            foreach (var device in devices)
                InitializeSingleDeviceInfo(operationType, device, null,
                    plantDataFlowHelper, deviceAttributes);
        }//eof method

        /// <summary>
        /// Attributes and file lists are looked up per device Guid in the data flow.
        /// projectFileInfos is expected to come from SetupExtraForDownloadOperation, so that method
        /// must run first.
        /// </summary>
        internal void InitializeMultiDeviceInfoForDownload(ICollection<Device> devices,
            Dictionary<Guid, BTFileInfo> projectFileInfos,
            PlantDataFlowHelper multiProjectDataFlow)
        {
            var operationType = OperationType.Download;

            //it is mandatory in download
            ResetMultiDeviceInfo();

            foreach (var device in devices)
                InitializeSingleDeviceInfo(operationType, device, projectFileInfos,
                    multiProjectDataFlow, null);
        }//eof method

        /// <summary>
        /// Builds exactly one device info with no Guid or channel details. Its operations are
        /// created with a null file list and null extra rules.
        /// </summary>
        internal void InitializeMultiDeviceInfo(OperationType operationType, DeviceAttributes deviceAttributes)
        {
            //it is mandatory in upload
            ResetMultiDeviceInfo();


            ProtocolManagerBase protocolManagerBase = GetProtocolManagerBaseInstance(deviceAttributes);

            var device = protocolManagerBase.CreateSingleDeviceInfo();
          

            var operations = protocolManagerBase.CreateProtocolOperationInfos(operationType,
                null, null);

            foreach (var operationInfo in operations)
                device.AddOperation(operationInfo);

            AddSingleDeviceInfo(device);

        }//eof method

        /// <summary>
        /// A non-null inDeviceAttributes takes the upload-style path and leaves guid as Guid.Empty.
        /// Otherwise the data flow supplies the attributes and the download file list. If both are
        /// null, deviceAttributes stays null and GetProtocolManagerBaseInstance fails when it reads
        /// the Protocol property.
        /// </summary>
        internal void InitializeSingleDeviceInfo(OperationType operationType,
            Device device,
            Dictionary<Guid, BTFileInfo> projectFileInfos,
            PlantDataFlowHelper inMultiProjectDataFlow,
            DeviceAttributes inDeviceAttributes)
        {
            DeviceAttributes deviceAttributes = null;

            List<BTFileInfo> filesInfoForOperation = null;
            var guid = Guid.Empty;
            
            if (inDeviceAttributes != null)
            {
                //it must be upload
                deviceAttributes = inDeviceAttributes;
                filesInfoForOperation = GetFileListForOperation(operationType, deviceAttributes);
            }
            else if (inMultiProjectDataFlow != null)
            {
                //it must be download
                guid = device.Guid;

                var deviceDataFlowManager =
                    inMultiProjectDataFlow.GetDeviceDataFlowHelper(guid);

                deviceAttributes = deviceDataFlowManager.GetDeviceAttributes();

                filesInfoForOperation =
                GetFileListForOperation(operationType, deviceDataFlowManager);
            }


            //IL CASO UPLOAD E DOWNLOAD IMPORT bisogna sostituire  project
            if (projectFileInfos != null &&
                projectFileInfos.ContainsKey(guid))
            {
                // Swaps the device's project file for the converted one from
                // SetupExtraForDownloadOperation, matching entries by the project XML Dir.
                filesInfoForOperation = ReplaceOrAddConfigurationBTFileInfo(filesInfoForOperation,
                    projectFileInfos[guid], deviceAttributes.ExtrasDefinition.ProjectDefinition.ProjectXmlDir);
            }

            var extraFileRules = GetExtraFileRulesForOperation(operationType, deviceAttributes);


            var protocolManagerBase =
                GetProtocolManagerBaseInstance(deviceAttributes);

            var singleDeviceInfo = protocolManagerBase.CreateSingleDeviceInfo();

            SetCommonSingleDeviceInfoProperties(
                singleDeviceInfo, guid, device.MacAddress, device.IPAddress, device.PasswordOpen,
                device.ServicePack);

            var operations = protocolManagerBase.CreateProtocolOperationInfos(operationType,
                filesInfoForOperation, extraFileRules);

            foreach (var operationInfo in operations)
                singleDeviceInfo.AddOperation(operationInfo);

            AddSingleDeviceInfo(singleDeviceInfo);

        }//eof method

        /// <summary>
        /// For each device, the protocol converts the project into myTmpFolder and the resulting
        /// file info, if any, is recorded under the device Guid. The device's extras are then
        /// created in the exchange folder. A Guid repeated in devices makes Dictionary.Add throw.
        /// </summary>
        internal void SetupExtraForDownloadOperation(List<Device> devices,
            PlantDataFlowHelper multiProjectDataFlow,
            string myTmpFolder,
            out Dictionary<Guid, BTFileInfo> projectFileInfos)
        {
            projectFileInfos = new Dictionary<Guid, BTFileInfo>();

            foreach (var device in devices)
            {
                var guid = device.Guid;

                var deviceDataFlowManager =
                    multiProjectDataFlow.GetDeviceDataFlowHelper(guid);

                var protocolManagerBase =
                    GetProtocolManagerBaseInstance(deviceDataFlowManager.GetDeviceAttributes());

                BTFileInfo importConfigurationBTFileInfo;
                protocolManagerBase.ExecPrjConversionForDownload(deviceDataFlowManager, myTmpFolder, out importConfigurationBTFileInfo);
                
                if (importConfigurationBTFileInfo != null)
                    projectFileInfos.Add(guid,
                        importConfigurationBTFileInfo);

                //copio i file XI XO LANG  e crea l'extra con in nome dall'XI
                deviceDataFlowManager.CreateExtrasInExchangeFolder(true);
            }
        }

        #endregion

        #region conversions tools

        /// <summary>
        /// Returns a new manager on every call. BTESU2 and BTESU3 share BTEsuManager, and any other
        /// protocol throws NotImplementedException.
        /// </summary>
        private static ProtocolManagerBase GetProtocolManagerBaseInstance(DeviceAttributes deviceAttributes)
        {
            switch (deviceAttributes.Protocol)
            {
                case ManagedProtocolProvider.BTESU2:
                case ManagedProtocolProvider.BTESU3:
                    return new BTEsuManager(deviceAttributes);
                case ManagedProtocolProvider.PELSARIO:
                    return new PelsarioManager(deviceAttributes);
                case ManagedProtocolProvider.MODBUS:
                    return new ModbusManager(deviceAttributes);
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Download throws here because download file lists come from the DeviceDataFlowHelper
        /// overload. GetInfo and None need no files, so they return null.
        /// </summary>
        private static List<BTFileInfo> GetFileListForOperation(OperationType operationType, DeviceAttributes deviceAttributes)
        {
            switch (operationType)
            {
                case OperationType.Upload:
                    return deviceAttributes.ExtrasDefinition.GetBTFileInfoListForUpload();

                case OperationType.None:
                case OperationType.GetInfo:
                    return null;

                case OperationType.Download:
                    throw new BTException("not managed");

                case OperationType.WriteMultiDeviceInfo:
                    return deviceAttributes.GetBTFileInfoListForFwUpdate();

                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Only Download is supported. GetInfo is not listed, so it falls to the default and throws
        /// NotImplementedException.
        /// </summary>
        private static List<BTFileInfo> GetFileListForOperation(OperationType operationType, DeviceDataFlowHelper deviceDataFlowHelper)
        {
            switch (operationType)
            {
                case OperationType.Upload:
                    throw new BTException("not managed");
                    
                case OperationType.None:
                    throw new BTException("not managed");
                    
                case OperationType.Download:
                    return deviceDataFlowHelper.GetBTFileInfoListForDownload();

                case OperationType.WriteMultiDeviceInfo:
                    throw new BTException("not managed");

                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// questo metodo ï¿½ chiamato in caso DMC - DOWNLOAD
        /// </summary>
        private static List<BTFileInfo> ReplaceOrAddConfigurationBTFileInfo(IEnumerable<BTFileInfo> inputList,
            BTFileInfo projectFileInfo, string projectXmlDir)
        {
            // Drops every entry whose Dir equals projectXmlDir and then inserts the converted
            // project first. For example, [A(dir 1), P(project dir), B] becomes [newP, A, B]. If
            // nothing matched, newP is still added at the front.
            var outputList = new List<BTFileInfo>();
            foreach (var btFileInfo in inputList)
            {
                if (btFileInfo.ExtraXmlInfo.Dir.Equals(projectXmlDir))
                    continue;

                outputList.Add(btFileInfo);
            }

            //in first position
            outputList.Insert(0, projectFileInfo);

            return outputList;
        }

        /// <summary>
        /// Returns null for None and GetInfo, and also when the attributes or their
        /// ExtrasDefinition are missing. Any unlisted operation type throws
        /// NotImplementedException.
        /// </summary>
        private static List<ExtraFileRule> GetExtraFileRulesForOperation(OperationType operationType, DeviceAttributes deviceAttributes)
        {
            List<ExtraFileRule> extraFileRules = null;

            switch (operationType)
            {
                case OperationType.Upload:
                    if (deviceAttributes != null && deviceAttributes.ExtrasDefinition != null)
                        extraFileRules = deviceAttributes.ExtrasDefinition.GetRulesForUpload();
                    break;

                case OperationType.Download:
                    if (deviceAttributes != null && deviceAttributes.ExtrasDefinition != null)
                        extraFileRules = deviceAttributes.ExtrasDefinition.GetRulesForDownload();
                    break;

                case OperationType.WriteMultiDeviceInfo:
                    if (deviceAttributes != null && deviceAttributes.ExtrasDefinition != null)
                        extraFileRules = deviceAttributes.ExtrasDefinition.GetRulesForFwUpdate();
                    break;

                case OperationType.None:
                case OperationType.GetInfo:
                    break;

                default:
                    throw new NotImplementedException();
            }

            return extraFileRules;
        }

        /// <summary>
        /// In mono-configurator mode the GUI starts with no UPnP device selected; otherwise the
        /// user can pick one.
        /// </summary>
        private static UPNPSelectionMode GetUPNPSelectionMode()
        {
            if (AppAttributes.IsMonoConfigurator())
                return UPNPSelectionMode.NoUPNPSelectedInitially;

            return UPNPSelectionMode.UPNPSelectableByUser;
        }

        #endregion
        

        #region common part

        internal bool CloseSession()
        {
            return ExecBackgroundOperation(OperationType.CloseConnection);
        }
        
        /// <summary>
        /// A true result means only that the operation was launched, not that it completed. The
        /// method returns false without launching when no protocol provider is current in
        /// ProtocolManagerContext.
        /// </summary>
        internal bool ExecBackgroundOperation(OperationType operationType)
        {
            if (_protocolManager == null || ProtocolManagerContext.CurrentProtocolProvider == null)
                return false;

            _protocolManager.LaunchInBackground(operationType);

            return true;
        }

        /// <summary>
        /// Same guard as the overload above; arg is passed by ref, so the background launch can
        /// hand a value back through it.
        /// </summary>
        internal bool ExecBackgroundOperation(OperationType operationType, ref Object arg)
        {
            if (_protocolManager == null || ProtocolManagerContext.CurrentProtocolProvider == null)
                return false;

            _protocolManager.LaunchInBackground(operationType, ref arg);

            return true;
        }

        public bool ExecBackgroundOperation(OperationType operationType, ref Object arg, Object arg1)
        {
            if (_protocolManager == null || ProtocolManagerContext.CurrentProtocolProvider == null)
                return false;

            _protocolManager.LaunchInBackground(operationType, ref arg, arg1);

            return true;
        }

        /// <summary>
        /// Sets the hardware IDs, then runs the GUI flow on the current _multiDeviceInfo with the
        /// application's theme, language, log and time settings. If the current device is MODBUS
        /// afterwards, its COM port is kept as PresetComPort for the next launch.
        /// </summary>
        internal bool ExecGuiOperation(Control parent, string confFilePath)
        {
            if (_protocolManager == null)
                return false;

            _protocolManager.ID_HWs = AppAttributes.ID_HWs;
           
            bool operationsFlowCompleted;
            _protocolManager.LaunchGUI(
                null,
                ThemeHelper.ThemeParser,
                AppAttributes.SoftwareFriendlyName,
                AppAttributes.Language,
                AppAttributes.Brand,
                confFilePath,
                _multiDeviceInfo,
                GetUPNPSelectionMode(),
                AppFolderManager.GetFolder(FolderTypes.LogFolder),
                (short)LogHelper.GetLogLevel(), AppAttributes.TimeZone, GlobalProperties.GetCheckMode(),
                false, true, out operationsFlowCompleted);

            var modbusDevice = ProtocolManagerContext.CurrentDeviceInfo as MODBUSSingleDeviceInfo;
            if (modbusDevice != null)
                _protocolManager.PresetComPort = modbusDevice.ChannelInfo.ComPortNum;
            return operationsFlowCompleted;

        }

        /// <summary>
        /// Uses the update folder as the configuration path for the GUI flow.
        /// </summary>
        private bool ExecGuiOperation(Control parent)
        {
            return ExecGuiOperation(parent, AppFolderManager.GetFolder(FolderTypes.Update));
        }

        /// <summary>
        /// Re-raises protocol notifications unchanged; the null check skips raising when no one has
        /// subscribed.
        /// </summary>
        private void _protocolManager_NotifyToVC3(string id, Dictionary<string, object> pars)
        {
            if (ProtocolEventRaised != null)
                ProtocolEventRaised(id, pars);
        }
        #endregion

        #endregion

    }//eof class
}//eof namespace
