/*
 * A read-only page that lists the devices of the run, one line each with its GUID and IP address,
 * taken from the shared multi-device info. The list is rebuilt on every Initialize. Validate lets
 * the wizard go on only when at least one device is listed.
 */
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>The page that lists the network devices the run works on.</summary>
    public class StepUPNPDevices : Step
    {
        private readonly ListBox listDevices;

        public StepUPNPDevices(StepManager sm)
        {
            FlowLayoutPanel flow = AddGroup("steps.StepUPNPDevices.caption");
            listDevices = new ListBox { Width = 500, Height = 240 };
            flow.Controls.Add(listDevices);
        }

        public override void Initialize()
        {
            base.Initialize();
            listDevices.Items.Clear();
            foreach (SingleDeviceInfo device in ProtocolManagerContext.MultiDevInfo.DeviceInfos)
                listDevices.Items.Add(string.Format("{0}  {1}", device.Guid, device.ChannelInfo.IpAddress));
        }

        public override bool Validate()
        {
            return listDevices.Items.Count > 0;
        }
    }
}
