using System.Collections.Generic;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;

namespace CalraVia.Protocol.ProtocolManager.BMManager.Common
{
    public delegate void BootloaderProgressHandler(string phase, int percent);

    /// <summary>
    /// Base of the tools that flash a device through its bootloader (USB HID, DFU, ...).
    /// Flow: Init, ExecuteUpdate, Close.
    /// </summary>
    public abstract class BootloaderTool
    {
        /// <summary>Progress of the update: phase text and percentage.</summary>
        public BootloaderProgressHandler ProgressChanged;

        public string Vid { get; protected set; }
        public string Pid { get; protected set; }
        public string DeviceGuid { get; protected set; }
        public int? ComPortNum { get; protected set; }
        public Logger Logger { get; set; }
        public BTResourceManager ResManager { get; set; }

        /// <returns>the tool's result code; <see cref="GetNotConnectedIntCode"/> when no device answers</returns>
        public virtual int Init(string vid, string pid, string deviceGuid, int? comPortNum)
        {
            Vid = vid;
            Pid = pid;
            DeviceGuid = deviceGuid;
            ComPortNum = comPortNum;
            return 0;
        }

        public abstract int ExecuteUpdate(Dictionary<string, object> pars);
        public abstract bool Close();
        public abstract string GetUserMessageBeforeUpgrade();
        public abstract string GetUserMessageAfterUpgrade();
        public abstract int GetNotConnectedIntCode();
    }
}
