/*
 * A wizard page for choosing the communication channel. Initialize shows only the radio buttons
 * that the current protocol provider supports, and pre-checks the one that matches the context's
 * current channel. Validate maps the checked button back to a SupportedProtocol value and writes
 * it into the shared ProtocolManagerContext. A false result keeps the wizard on the page.
 */
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>The page where the user picks the channel to the device: network, USB or serial port.</summary>
    public class StepCommunicationType : Step
    {
        private readonly RadioButton radioEthernet;
        private readonly RadioButton radioUSB;
        private readonly RadioButton radioSerial;

        public StepCommunicationType(StepManager sm)
        {
            FlowLayoutPanel flow = AddGroup("steps.StepCommunicationType.caption");
            radioEthernet = new RadioButton { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("gen.ethernet") };
            radioUSB = new RadioButton { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("gen.usb") };
            radioSerial = new RadioButton { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("gen.serial") };
            flow.Controls.AddRange(new Control[] { radioEthernet, radioUSB, radioSerial });
        }

        /// <summary>
        /// A Modbus provider hides the network choice, and its USB channel becomes COM_USB instead
        /// of USB.
        /// </summary>
        private static bool IsModbus
        {
            get { return ProtocolManagerContext.CurrentProtocolProvider is IVirtualCOMModbus; }
        }

        public override void Initialize()
        {
            base.Initialize();
            radioEthernet.Visible = !IsModbus;
            // Serial is offered only when the provider works over RS232.
            radioSerial.Visible = ProtocolManagerContext.CurrentProtocolProvider is IRS232Working;
            // Pre-selection follows the current channel. For example, channel RS232 with a
            // provider that is not IRS232Working gives the serial button a Checked value of false,
            // because its Visible is false, so serial is not pre-selected.
            switch (ProtocolManagerContext.CurrentChannel)
            {
                case SupportedProtocol.RS232:
                    radioSerial.Checked = radioSerial.Visible;
                    break;
                case SupportedProtocol.USB:
                case SupportedProtocol.COM_USB:
                    radioUSB.Checked = true;
                    break;
                default:
                    // Any other channel, lanUPNP_USB included, pre-checks the network button, but
                    // only if that button is shown.
                    radioEthernet.Checked = radioEthernet.Visible;
                    break;
            }
        }

        /// <summary>Sets the chosen channel in the context.</summary>
        public override bool Validate()
        {
            // Visible is tested together with Checked, so a button hidden for this provider counts
            // as unchecked even if it kept a check from an earlier Initialize. The USB button is
            // never hidden, so it needs no such test. When nothing counts as checked, the page is
            // kept.
            if (radioEthernet.Checked && radioEthernet.Visible)
                ProtocolManagerContext.CurrentChannel = SupportedProtocol.lanUPNP_USB;
            else if (radioUSB.Checked)
                ProtocolManagerContext.CurrentChannel = IsModbus ? SupportedProtocol.COM_USB : SupportedProtocol.USB;
            else if (radioSerial.Checked && radioSerial.Visible)
                ProtocolManagerContext.CurrentChannel = SupportedProtocol.RS232;
            else
                return false;
            return true;
        }
    }
}
