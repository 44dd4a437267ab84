/*
 * A page for picking a serial port, and also the base of the Modbus serial page, which reuses its
 * combo box and flow panel. Initialize refills the list with the port names the system reports and
 * preselects the context's preset port by its number. Validate writes the chosen or typed name,
 * and the number at its end, into the current device's channel info.
 */
using System.IO.Ports;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>The page where the user picks the serial port of the device.</summary>
    public class StepSerialPort : Step
    {
        protected readonly ComboBox comboPorts;
        protected readonly FlowLayoutPanel flow;

        public StepSerialPort(StepManager sm)
        {
            flow = AddGroup("steps.StepSerialPort.caption");
            flow.Controls.Add(new Label { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("steps.StepSerialPort.port") });
            comboPorts = new ComboBox { Width = 200 };
            flow.Controls.Add(comboPorts);
        }

        public override void Initialize()
        {
            base.Initialize();
            comboPorts.Items.Clear();
            comboPorts.Items.AddRange(SerialPort.GetPortNames().Cast<object>().ToArray());
            // Ports are matched by number, not by name. With preset 3 and ports COM1 and COM3,
            // COM3 is chosen. A preset of 0 or less is ignored, even though a port name without
            // trailing digits also gives 0.
            string preset = comboPorts.Items.Cast<string>().FirstOrDefault(p => PortNumber(p) == ProtocolManagerContext.PresetComPort);
            if (preset != null && ProtocolManagerContext.PresetComPort > 0)
                comboPorts.Text = preset;
        }

        /// <summary>The number at the end of a port name (COM3, /dev/ttyS3), or 0.</summary>
        protected static int PortNumber(string portName)
        {
            // Null becomes empty. Only digits at the very end count, so COM12 gives 12, and a name
            // that ends in a letter gives 0.
            Match m = Regex.Match(portName ?? string.Empty, @"(\d+)$");
            return m.Success ? int.Parse(m.Groups[1].Value) : 0;
        }

        /// <summary>Sets the chosen port in the device's channel.</summary>
        public override bool Validate()
        {
            // The combo box takes typed text, so the port may be one that is not in the list. Only
            // blank text is refused.
            string port = comboPorts.Text.Trim();
            if (port.Length == 0)
                return false;
            ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo.ComPortName = port;
            ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo.ComPortNum = PortNumber(port);
            return true;
        }
    }
}
