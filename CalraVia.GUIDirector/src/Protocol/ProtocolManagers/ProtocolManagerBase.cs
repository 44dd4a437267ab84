using System.Collections.Generic;
using System.IO;
using System.Xml;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>
    /// What the protocol manager needs of a device of one protocol: its device information and the operations
    /// with the extras that they send or receive.
    /// </summary>
    internal abstract class ProtocolManagerBase
    {
        protected ProtocolManagerBase(DeviceAttributes deviceAttributes)
        {
            DeviceAttributes = deviceAttributes;
        }

        protected DeviceAttributes DeviceAttributes { get; private set; }

        internal static ProtocolOperationInfo GetOperationInfoByType(List<ProtocolOperationInfo> operations, OperationType operationType)
        {
            return operations.Find(o => o.OpCode == operationType);
        }

        internal abstract EvolutedDevice CreateSingleDeviceInfo();

        /// <summary>
        /// The operation with its files: an upload receives the files, the other operations send them, the extras
        /// that a rule leaves out (Ignore, DontSend) aside. Reading the parameters gathers them in entities, the
        /// device information has no files, a firmware update runs in working mode.
        /// </summary>
        internal virtual List<ProtocolOperationInfo> CreateProtocolOperationInfos(OperationType operationType,
            List<BTFileInfo> files, List<ExtraFileRule> extraFileRules)
        {
            if (operationType == OperationType.GetAllParams)
                return new List<ProtocolOperationInfo> { new EntitiesBasedOperationInfo(operationType) };
            if (operationType == OperationType.GetInfo)
                return new List<ProtocolOperationInfo> { new ProtocolOperationInfo(operationType) };
            var operation = new FileBasedOperationInfo(operationType == OperationType.WriteMultiDeviceInfo ? OperationType.FirmwareUpdateWM : operationType);
            if (files != null)
            {
                List<BTFileInfo> selected = files.FindAll(f => IsTransferred(f, extraFileRules));
                if (operationType == OperationType.Upload)
                    operation.FileListRx.AddRange(selected);
                else
                    operation.FileListTx.AddRange(selected);
            }
            ProtocolOperationDefinition definition = DeviceAttributes.ExtrasDefinition == null
                || DeviceAttributes.ExtrasDefinition.OperationsDefinition == null
                || !DeviceAttributes.ExtrasDefinition.OperationsDefinition.ContainsKey(operationType)
                ? null : DeviceAttributes.ExtrasDefinition.OperationsDefinition[operationType];
            if (definition != null)
            {
                operation.PreMessages = definition.PreMessages;
                operation.PostMessages = definition.PostMessages;
            }
            return new List<ProtocolOperationInfo> { operation };
        }

        private static bool IsTransferred(BTFileInfo file, List<ExtraFileRule> rules)
        {
            if (rules == null || file.ExtraXmlInfo == null)
                return true;
            ExtraFileRule rule = rules.Find(r => r.Dir == file.ExtraXmlInfo.Dir);
            return rule == null || (rule.RxAction != ExtraFileRule.RxActionVal.Ignore && rule.TxAction != ExtraFileRule.TxActionVal.DontSend);
        }

        /// <summary>The project XML in the configuration extra that the device sent.</summary>
        internal virtual void ExtractConfExtraContent(BTFileInfo confExtra, out XmlDocument projectXml)
        {
            string folder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(folder);
                ExtraFileManager.GetExtraContent(confExtra, folder, AppAttributes.ExtraPassword);
                projectXml = new XmlDocument();
                projectXml.Load(Path.Combine(folder, "project.xml"));
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(folder);
            }
        }

        /// <summary>
        /// Packs the device's project, converted by the device's rules for a download (prj2conf), into the folder; the
        /// caller sends it in place of the configuration extra.
        /// </summary>
        internal virtual void ExecPrjConversionForDownload(DeviceDataFlowHelper deviceDataFlowHelper, string tmpFolder,
            out BTFileInfo projectFileInfo)
        {
            string projectFolder = Path.Combine(tmpFolder, deviceDataFlowHelper.GetGuid().ToString());
            string projectExtraFolder = Path.Combine(projectFolder, deviceDataFlowHelper.GetProjectExtraDir);
            BTUtil.CreateFolder(projectExtraFolder);
            XmlDocument conf;
            ConversionsRunner.ExecXmlConversion(DeviceAttributes, ConversionsRunner.ConversionType.Download, deviceDataFlowHelper.GetProjectXml(), out conf);
            conf.Save(Path.Combine(projectExtraFolder, "project.xml"));
            ExtraFileManager.BuildExtraFile(projectExtraFolder, projectFolder, AppAttributes.ExtraPassword, deviceDataFlowHelper.GetProjectExtraDir);
            projectFileInfo = new BTFileInfo(Path.Combine(projectFolder, deviceDataFlowHelper.GetProjectExtraDir + "." + AppAttributes.Extension),
                AppAttributes.ExtraPassword);
            projectFileInfo.CreateExtraXMLFileInfo();
        }
    }
}
