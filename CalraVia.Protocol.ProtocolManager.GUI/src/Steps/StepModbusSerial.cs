using System;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>The serial page of a Modbus provider: the port and the device address, with which the provider connects.</summary>
    public class StepModbusSerial : StepSerialPort
    {
        private const int DefaultBaudRate = 38400;
        private readonly NumericUpDown numericAddress;

        public StepModbusSerial(StepManager sm) : base(sm)
        {
            flow.Controls.Add(new Label { AutoSize = true, Text = ProtocolManagerContext.RM.GetString("steps.StepModbusSerial.address") });
            numericAddress = new NumericUpDown { Minimum = 1, Maximum = 247, Value = 1 };
            flow.Controls.Add(numericAddress);
        }

        /// <summary>Connects the provider on the chosen port; a refusal is shown to the user and keeps the page.</summary>
        public override bool Validate()
        {
            if (!base.Validate())
                return false;
            try
            {
                ((IVirtualCOMModbus)ProtocolManagerContext.CurrentProtocolProvider).SetVirtualComParams(false,
                    comboPorts.Items.Cast<string>().ToList(), comboPorts.Text.Trim(), DefaultBaudRate, (int)numericAddress.Value);
                return true;
            }
            catch (Exception ex)
            {
                ProtocolManagerContext.MyLogger.LogException("[StepModbusSerial][Validate]", ex);
                ProtocolManagerContext.SendErrorLog(ex.GetErrorMessage(ProtocolManagerContext.RM), "gen.msg.attention",
                    ProtocolManagerContext.ErrorType.ERR, false);
                return false;
            }
        }
    }
}
