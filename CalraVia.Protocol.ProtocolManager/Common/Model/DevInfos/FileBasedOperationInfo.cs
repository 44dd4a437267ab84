/*
 * Describes an operation that moves files: files to send, files received, and files to convert
 * with a rules file. All three lists start empty, so callers can add to them directly.
 */
using System.Collections.Generic;
using CalraVia.Core.FileManagement;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// An operation that sends or receives files.
    /// </summary>
    public class FileBasedOperationInfo : ProtocolOperationInfo
    {
        public FileBasedOperationInfo()
        {
            FileListTx = new List<BTFileInfo>();
            FileListRx = new List<BTFileInfo>();
            FileToConvert = new List<BTFileInfo>();
        }

        /// <summary>
        /// The this() call creates the three file lists. The implicit base constructor creates the
        /// message lists, so none of the five lists is null here.
        /// </summary>
        public FileBasedOperationInfo(OperationType opCode) : this()
        {
            OpCode = opCode;
        }

        public List<BTFileInfo> FileListTx { get; set; }
        public List<BTFileInfo> FileListRx { get; set; }
        /// <summary>Milliseconds to wait after the operation.</summary>
        public int TimeToWaitAfterOperation { get; set; }
        public string ConversionRulesFilePath { get; set; }
        public List<BTFileInfo> FileToConvert { get; set; }
    }
}
