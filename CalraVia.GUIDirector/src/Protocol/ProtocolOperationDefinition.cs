using System.Collections.Generic;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol
{
    /// <summary>The extras and messages of one protocol operation of a device (appParams device/extra/upload, download, firmwareUpdate).</summary>
    internal class ProtocolOperationDefinition
    {
        internal OperationType OperationType { get; set; }
        internal List<UserMessage> PreMessages { get; set; }
        internal List<UserMessage> PostMessages { get; set; }
        internal string SetResources { get; set; }
        internal List<ExtraItemDefinition> ExtraDefinitions { get; set; }
    }
}
