/*
 * A provider that talks to a device over the serial port named in the device's channel info.
 * GetDeviceInfo opens the port, asks the device to identify itself and waits for the answer, which
 * arrives through an event. It then closes the port and returns the versions, state and buffer
 * size as a dictionary, also sending them as a progress message. FirmwareUpdateBootloader gets the
 * bootloader tool for the device's tool id, connects through it, and sends each firmware file of
 * the current operation, stopping at the first refusal.
 */
using System.Collections.Generic;
using System.IO;
using System.Threading;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager.BMManager;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.UpdateLib;

namespace CalraVia.Protocol.ProtocolManager.Providers.Pelsario
{
    /// <summary>
    /// Provider of the Pelsario devices, over their serial link (parts 033, 030, 039): reads the device information
    /// on the port that the wizard's serial page sets. A device in boot mode is flashed through the tool of its bootloader.
    /// </summary>
    public class PelsarioProtocol : ProtocolProvider, IRS232Working, IFirmwareUpdaterBM
    {
        /// <summary>
        /// The longest GetDeviceInfo waits for the identification answer, in milliseconds (30
        /// seconds).
        /// </summary>
        private const int AnswerTimeout = 30000;

        public override Dictionary<string, object> GetDeviceInfo()
        {
            // If Open returns false, the call stops with the port name before any request is sent.
            Nit.Pelsario.Comm.Core.Core core = CoreFactory.GetCore();
            if (!core.Open(DeviceInfo.ChannelInfo.ComPortName, false))
                throw new BTException("No device on the port " + DeviceInfo.ChannelInfo.ComPortName);
            DevInfoData info = null;
            ValidationResult validation = null;
            string cause = null;
            // The answer comes through an event, so the handler stores its three values and sets
            // this event, which the calling thread waits on.
            var done = new ManualResetEvent(false);
            var reader = new DeviceInformation();
            reader.OnDeviceInformationResult += (i, v, c) => { info = i; validation = v; cause = c; done.Set(); };
            try
            {
                reader.Identification();
                // On a timeout, the finally block still closes the reader and the port before the
                // exception leaves.
                if (!done.WaitOne(AnswerTimeout))
                    throw new BTException("The device does not answer");
            }
            finally
            {
                reader.Close();
                core.Close();
            }
            // The answer is checked only after the port is closed. The error code and the device's
            // cause text go into the message.
            if (validation.Error != DeviceInformation.DeviceError.None)
                throw new BTException("The device does not answer: " + validation.Error + " " + cause);
            // Versions are joined as version.release.build; for example, 2, 5 and 17 give 2.5.17.
            string fw = string.Format("{0}.{1}.{2}", info.FwVersion.Version, info.FwVersion.Release, info.FwVersion.Build);
            string hw = string.Format("{0}.{1}.{2}", info.HwVersion.Version, info.HwVersion.Release, info.HwVersion.Build);
            RaiseOperationProgressEvent(CoreProviderProgressNotificationType.OperationMessage, "pelsario.deviceInfo",
                info.ModObj.ToString(), fw, hw, info.DeviceState.ToString(), info.BufferSize.ToString());
            return new Dictionary<string, object>
            {
                { "ModObj", info.ModObj }, { "FwVersion", fw }, { "HwVersion", hw }, { "State", info.DeviceState }, { "BufferSize", info.BufferSize }
            };
        }

        /// <summary>
        /// Flashes the operation's files (those in its extras, unpacked) with the tool of the device's bootloader:
        /// Init on the bootloader's USB ids, ExecuteUpdate of each file, Close. A phase of the tool shows in the list.
        /// </summary>
        public void FirmwareUpdateBootloader()
        {
            var device = (PELSARIOSingleDeviceInfo)DeviceInfo;
            BootloaderTool tool = BootloadersManager.GetBootloaderTool(device.BootloaderToolId, ProtocolManagerContext.MyLogger, ProtocolManagerContext.RM);
            // An empty phase is sent as a plain continue notice. Any other phase is sent as a
            // progress change with its percent.
            tool.ProgressChanged = (phase, percent) => RaiseOperationStatusChangedEvent(string.IsNullOrEmpty(phase)
                ? CoreGUINotificationType.Continue : CoreGUINotificationType.OperationProgressChanged, percent, phase);
            try
            {
                // Init returning the tool's own not-connected code means no device in boot mode
                // was found, and the update stops before any file is sent.
                if (tool.Init(device.BootloaderVid, device.BootloaderPid, device.BootloaderDeviceGuid, null) == tool.GetNotConnectedIntCode())
                    throw new BTException("No device in boot mode answers to the bootloader " + device.BootloaderToolId);
                foreach (string file in FirmwareFiles((FileBasedOperationInfo)ProtocolManagerContext.CurrentOperation))
                {
                    // Files are sent in the order FirmwareFiles yields them. A nonzero result
                    // stops the remaining files, and the finally block closes the tool in every
                    // case.
                    int result = tool.ExecuteUpdate(new Dictionary<string, object> { { "FileName", file } });
                    if (result != 0)
                        throw new BTException(string.Format("The bootloader {0} refused {1}: error {2}", device.BootloaderToolId, Path.GetFileName(file), result));
                }
            }
            finally
            {
                tool.Close();
            }
        }

        /// <summary>
        /// Yields paths lazily. A file without extra information is yielded as it is. A file with
        /// extra information is unpacked, with its password, into a folder under the project's
        /// temporary firmware folder named by its extra directory, and then every file of that
        /// folder is yielded. Because the method is lazy, each unpacking happens only when the
        /// update loop reaches that entry.
        /// </summary>
        private static IEnumerable<string> FirmwareFiles(FileBasedOperationInfo operation)
        {
            foreach (BTFileInfo file in operation.FileListTx)
            {
                if (file.ExtraXmlInfo == null)
                {
                    yield return file.FullPath;
                    continue;
                }
                string folder = Path.Combine(ProtocolManagerContext.ProjectTmpFrwFolder, file.ExtraXmlInfo.Dir);
                ExtraFileManager.GetExtraContent(file, folder, file.Password);
                // Only the top level of the folder is read; subfolders are not searched.
                foreach (string content in Directory.GetFiles(folder))
                    yield return content;
            }
        }
    }
}
