/*
 * Wraps a HID bootloader client (Cli) in the BootloaderTool contract. Init builds a VID/PID
 * string, creates the client and initialises it with that string and the device GUID, returning
 * the client's code. ExecuteUpdate passes a file name to the client's firmware update, and client
 * progress is relayed through ProgressChanged with a localized phase label. Init must run before
 * ExecuteUpdate, because _cliBl is only assigned there.
 */
using System;
using System.Collections.Generic;
using System.Text;
using HIDBootLoader;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;

namespace CalraVia.Protocol.ProtocolManager.Providers.HID.BM
{
    public class HIDBootloaderTool : BootloaderTool, IBootModeDetectable
    {
        private Cli _cliBl;
        private string _vidpid;
        private int _dfuPrevPhaseCode = -1;

        private string vidpidPattern = "Vid_{0}&Pid_{1}";

        public override int Init(string vid, string pid, string deviceGuid, int? comPortNum) {
            base.Init(vid,pid,deviceGuid,comPortNum);
            // For example, vid "04D8" and pid "003C" give "Vid_04D8&Pid_003C".
            _vidpid = string.Format(vidpidPattern, vid, pid);
            return InitImpl();
        }

        private int InitImpl() {

            _cliBl = new Cli();
            // The event is static, so the handler is attached on the Cli type rather than on this
            // instance.
            Cli.onProgrEvent += Cli_onProgrEvent;
            // DeviceGuid is set by base.Init. A malformed GUID string makes the Guid constructor
            // throw.
            int r = _cliBl.Init(_vidpid,new Guid(DeviceGuid));

            return r;

        }

        #region Progress
        private void Cli_onProgrEvent(Cli.Mode mode, int percent)
        {
            if (ProgressChanged == null)
                return;

            // Any mode other than Downloading or Verifying is reported with this empty label.
            string operation = "";

            switch (mode)
            {

                case Cli.Mode.Downloading:
                    operation = ResManager.GetString("HID.phase.downloading");
                    break;

                case Cli.Mode.Verifying:
                    operation = ResManager.GetString("HID.phase.verifying");
                    break;

            }
           
            ProgressChanged(operation, percent);

        }

        #endregion Progress

        public override int ExecuteUpdate(Dictionary<string, object> pars)
        {
            // pars must hold a string under "FileName". A missing key throws KeyNotFoundException.
            return _cliBl.firmwareUpdate((string)pars["FileName"]);
        }


        public override bool Close() {
            return true;
        }

        override public string GetUserMessageBeforeUpgrade()
        {
            return null;
        }

        override public string GetUserMessageAfterUpgrade()
        {
            return null;
        }


        public override int GetNotConnectedIntCode()
        {
            return 1;
        }

    }
}
