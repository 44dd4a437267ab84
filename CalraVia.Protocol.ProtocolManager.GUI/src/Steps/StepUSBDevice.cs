using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>The page that asks the user to connect the device by USB.</summary>
    public class StepUSBDevice : Step
    {
        public StepUSBDevice(StepManager sm)
        {
            FlowLayoutPanel flow = AddGroup("steps.StepUSBDevice.caption");
            flow.Controls.Add(new Label { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("steps.StepUSBDevice.connect") });
        }
    }
}
