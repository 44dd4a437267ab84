/*
 * Runs a firmware upgrade over DFU through the Dfu interop wrapper. Init passes the USB ids, an
 * optional brace-wrapped device GUID, the log folder and a progress callback to Dfu.Init.
 * ExecuteUpdate then runs Dfu.Upgrade on the file named in its parameters and closes the session
 * in every case. During the upgrade, the callback turns phase codes into localized labels and
 * forwards each label with its percent to ProgressChanged. The last phase seen is kept in a field
 * between callbacks, so a label is sent only on the call where the phase changes.
 */
using System;
using System.Collections.Generic;
using System.Text;

using CalraVia.Protocol.ProtocolManager.Providers;
using CalraVia.Protocol.ProtocolManager.Common;
using Interop_DfuSe;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;

namespace CalraVia.Protocol.ProtocolManager.Providers.DFU.BM {
    public class DFUBootloaderTool : BootloaderTool {
        /// <summary>
        /// Holds the last phase code the progress handler saw; starting at -1 makes the first phase
        /// reported count as a change.
        /// </summary>
        private int _dfuPrevPhaseCode = -1;

        //**************************************************************
        public override int Init(string vid, string pid, string deviceGuid, Nullable<int> comPortNum) {
            base.Init(vid, pid, deviceGuid, comPortNum);

            // A non-empty GUID is wrapped in braces, so "abc" becomes "{abc}", and the overload
            // that targets that device is used; an empty string uses the ids alone.
            if (deviceGuid != "") {
                return this.InitDFUUpdateImpl(vid, pid, "{" + deviceGuid + "}");
            }
            #region InitICPUpdate
            else {
                return this.InitDFUUpdateImpl(vid, pid);
            }
            #endregion
        }
        //**************************************************************
        private int InitDFUUpdateImpl(string vid, string pid) {
            return Dfu.Init(vid, pid, ProtocolManagerContext.LogFolder, onDFUProgressHandler);

        }
        private int InitDFUUpdateImpl(string vid, string pid, string guid) {
            return Dfu.Init(vid, pid, guid, ProtocolManagerContext.LogFolder, onDFUProgressHandler);
        }
        //**************************************************************
        public override int ExecuteUpdate(Dictionary<string, object> pars) {
            this.Logger.Log("[DFUBootloaderTool][ExecuteDFUUpdate]");
            int rc = Dfu.DFUERR_NO_ERROR;
            try {
                //----------------------------------
                this.Logger.Log("[DFUBootloaderTool][ExecuteDFUUpdate] Dfu.Upgrade . . .");

                rc = Dfu.Upgrade((string)pars["FileName"]);

                this.Logger.Log("[DFUBootloaderTool][ExecuteDFUUpdate] . . . OK");
                //----------------------------------
            } catch (Exception) {
                rc = Dfu.DFUERR_EXCEPTION;
            } finally {
                this.Logger.Log("[DFUBootloaderTool][ExecuteDFUUpdate] Dfu.Close . . .");

                Dfu.Close();

                this.Logger.Log("[DFUBootloaderTool][ExecuteDFUUpdate] . . . OK");
            }
            return rc;
        }
        //**************************************************************
        public override bool Close() {
            // Any error from Close is swallowed, and true is returned regardless.
            try {
                Dfu.Close();
            } catch { }
            return true;
        }
        //**************************************************************
        public override string GetUserMessageBeforeUpgrade() { return null; }
        public override string GetUserMessageAfterUpgrade() { return null; }
        //**************************************************************
        public override int GetNotConnectedIntCode() {
            return Dfu.DFUERR_NOT_CONNECTED;
        }
        //**************************************************************
        private void onDFUProgressHandler(string msg, int phaseCode, int percent) {
            string description = string.Empty;

            // Labels are looked up only when the phase changes: codes 10, 20 and 30 map to the
            // erasing, downloading and verifying labels, and any other code leaves the label
            // empty. For example, codes 10, 10, 20 give "erasing", "", "downloading".
            if (phaseCode != this._dfuPrevPhaseCode) {
                if (phaseCode == 10) {
                    description = ResManager.GetString("DFU.phase.erasing");
                } else if (phaseCode == 20) {
                    description = ResManager.GetString("DFU.phase.downloading");
                } else if (phaseCode == 30) {
                    description = ResManager.GetString("DFU.phase.verifying");
                }
                this._dfuPrevPhaseCode = phaseCode;
            }
            // chiamata alla delegate che avverte l'UI dell'evolversi dell'operazione.
            // le informazioni sono race le varie fasi del dfu e la percentuale dell'avanzamento di ognuna di esse
            if (this.ProgressChanged != null) {
                this.ProgressChanged(description, percent);
            }
        }

        //**************************************************************
    }
}
