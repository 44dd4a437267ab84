/*
 * Carries the settings of a BTesu device as plain properties filled from outside: protocol version
 * strings, reboot delays, FTP user and password pairs, USB serial timing, and a custom check with
 * its named parameters. The three RNDIS values can be set from outside only together, through
 * SetRNDISData.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    /// <summary>The BTesu protocol (btesu, btesu3 over USB RNDIS, btesuxp) of a device, as appParams.xml defines it.</summary>
    internal class BTEsuProtocolInfos : ProtocolInfos
    {
        internal BTEsuProtocolInfos()
        {
            // The dictionary is created here so callers can add parameters without a null check,
            // and its private setter keeps it from being replaced.
            CustomChecksParameters = new Dictionary<string, string>();
        }

        internal string Btesu2Ver { get; set; }
        internal string WatershedVer { get; set; }
        internal string RequestUploadVer { get; set; }
        internal int RetryDelayOnReboot { get; set; }
        internal int RebootMinDelay { get; set; }

        /// <summary>
        /// Each operation has its own FTP login pair: configuration upload, configuration download,
        /// firmware update and the two recovery paths.
        /// </summary>
        internal string Ftp_user_uploadCfg { get; set; }
        internal string Ftp_pwd_uploadCfg { get; set; }
        internal string Ftp_user_downloadCfg { get; set; }
        internal string Ftp_pwd_downloadCfg { get; set; }
        internal string Ftp_user_updateFw { get; set; }
        internal string Ftp_pwd_updateFw { get; set; }
        internal string Ftp_user_ConfRecovery { get; set; }
        internal string Ftp_pwd_ConfRecovery { get; set; }
        internal string Ftp_user_UpdateRecovery { get; set; }
        internal string Ftp_pwd_UpdateRecovery { get; set; }

        internal int UsbSerialTransferResultTimeoutFactor { get; set; }
        internal int UsbSerialDefaultReadTimeout { get; set; }
        internal int UsbSerialTxDelay { get; set; }
        internal int SerialOpenPortRetry { get; set; }
        internal int SerialOpenPortDelayOnRetry { get; set; }

        /// <summary>The RNDIS subnetwork of a btesu3 device: its address, net mask and the host's address.</summary>
        internal string RndisAddress { get; private set; }
        internal string RndisNetMask { get; private set; }
        internal string RndisHostAddress { get; private set; }

        internal int CustomCheck { get; set; }
        internal Dictionary<string, string> CustomChecksParameters { get; private set; }

        /// <summary>
        /// This is the only way outside the class to set the RNDIS values, and it writes all three
        /// at once.
        /// </summary>
        internal void SetRNDISData(string address, string netMask, string hostAddress)
        {
            RndisAddress = address;
            RndisNetMask = netMask;
            RndisHostAddress = hostAddress;
        }
    }
}
