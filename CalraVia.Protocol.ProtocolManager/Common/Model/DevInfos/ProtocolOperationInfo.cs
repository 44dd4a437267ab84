/*
 * Base record for one requested operation: its code, its result and the user messages around it;
 * subclasses add files or entities. The message lists start empty, so readers need no null checks
 * unless a setter replaces them.
 */
using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// An operation requested on a device, with its result.
    /// </summary>
    public class ProtocolOperationInfo
    {
        public ProtocolOperationInfo()
        {
            PreMessages = new List<UserMessage>();
            PostMessages = new List<UserMessage>();
        }

        public ProtocolOperationInfo(OperationType opCode) : this()
        {
            OpCode = opCode;
        }

        public OperationType OpCode { get; set; }
        public OperationResult OpResult { get; set; }
        public string OpResultMsg { get; set; }
        public List<UserMessage> PreMessages { get; set; }
        public List<UserMessage> PostMessages { get; set; }
    }
}
