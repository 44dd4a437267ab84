/*
 * Holds a device's identity, channel, bootloader tool id and requested operations. The constructor
 * creates Operations and ChannelInfo, so neither is null unless reassigned.
 */
using System;
using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// One device and the operations requested on it.
    /// </summary>
    public partial class SingleDeviceInfo
    {
        public SingleDeviceInfo()
        {
            Operations = new List<ProtocolOperationInfo>();
            ChannelInfo = new ChannelInfo();
        }

        public Guid Guid { get; set; }
        public List<ProtocolOperationInfo> Operations { get; set; }
        public ChannelInfo ChannelInfo { get; set; }
        public string BootloaderToolId { get; set; }

        /// <summary>
        /// Returns true for an empty Operations list, since TrueForAll succeeds on no items. A
        /// single NotExecuted, KO or Skipped operation makes it false.
        /// </summary>
        public bool AllOperationsCompletedWithSuccess()
        {
            return Operations.TrueForAll(op => op.OpResult == OperationResult.OK);
        }
    }
}
