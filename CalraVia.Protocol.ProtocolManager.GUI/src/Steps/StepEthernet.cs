/*
 * A page for the device's IP address. Initialize fills the text box from the current device's
 * channel info, and Validate writes the parsed address back there. A value the user accepted is
 * therefore shown again when the page is revisited.
 */
using System.Net;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>The page where the user gives the network address of the device.</summary>
    public class StepEthernet : Step
    {
        private readonly TextBox textIpAddress;

        public StepEthernet(StepManager sm)
        {
            FlowLayoutPanel flow = AddGroup("steps.StepEthernet.caption");
            flow.Controls.Add(new Label { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("steps.StepEthernet.ipAddress") });
            textIpAddress = new TextBox { Width = 200 };
            flow.Controls.Add(textIpAddress);
        }

        public override void Initialize()
        {
            base.Initialize();
            textIpAddress.Text = ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo.IpAddress;
        }

        public override bool Validate()
        {
            IPAddress address;
            // The text is trimmed so that surrounding spaces don't break the parse. Empty or
            // unparsable text keeps the wizard on the page. What is stored is the parsed address's
            // ToString, so short or IPv6 forms are accepted and saved in that form; for example,
            // 10.1 is saved as 10.0.0.1.
            if (!IPAddress.TryParse(textIpAddress.Text.Trim(), out address))
                return false;
            ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo.IpAddress = address.ToString();
            return true;
        }
    }
}
