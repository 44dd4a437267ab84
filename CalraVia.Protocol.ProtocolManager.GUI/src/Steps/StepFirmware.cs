/*
 * A page that picks one firmware file for every firmware-update operation of every device in the
 * run. FirmwareOperations gathers those operations from the shared multi-device info. Initialize
 * asks the wizard to pass the page when each of them already has a file. Validate gives the chosen
 * file to all of them, replacing the file lists they had.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>
    /// The page where the user picks the firmware file of the update; passed over when the host
    /// already gave the file of every firmware operation.
    /// </summary>
    public class StepFirmware : Step
    {
        private readonly TextBox textFile;

        public StepFirmware(StepManager sm)
        {
            FlowLayoutPanel flow = AddGroup("steps.StepFirmware.caption");
            textFile = new TextBox { Width = 400 };
            Button browse = new Button { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("steps.StepFirmware.browse") };
            browse.Click += delegate
            {
                using (OpenFileDialog dlg = new OpenFileDialog())
                    if (dlg.ShowDialog(this) == DialogResult.OK)
                        textFile.Text = dlg.FileName;
            };
            flow.Controls.AddRange(new Control[] { textFile, browse });
        }

        /// <summary>
        /// Only file-based operations are kept, and only those with one of the three firmware
        /// opcodes. An operation with one of these codes that is not file-based is ignored.
        /// </summary>
        private static IEnumerable<FileBasedOperationInfo> FirmwareOperations()
        {
            return ProtocolManagerContext.MultiDevInfo.DeviceInfos.SelectMany(d => d.Operations).OfType<FileBasedOperationInfo>()
                .Where(op => op.OpCode == OperationType.UpdateFirmware || op.OpCode == OperationType.FirmwareUpdateBM || op.OpCode == OperationType.FirmwareUpdateWM);
        }

        public override void Initialize()
        {
            base.Initialize();
            // All returns true on an empty sequence, so a run with no firmware operation also
            // skips the page.
            if (FirmwareOperations().All(op => op.FileListTx.Count > 0))
                CallSkipStepEvent(Direction.Ahead);
        }

        /// <summary>Gives the chosen file to the firmware operations.</summary>
        public override bool Validate()
        {
            // The path must name an existing file. Empty text fails this check as well, which
            // keeps the wizard on the page.
            if (!File.Exists(textFile.Text))
                return false;
            // Each firmware operation gets a new one-entry list with the same path, so one file
            // goes to every device.
            foreach (FileBasedOperationInfo op in FirmwareOperations())
                op.FileListTx = new List<BTFileInfo> { new BTFileInfo { FullPath = textFile.Text } };
            return true;
        }
    }
}
