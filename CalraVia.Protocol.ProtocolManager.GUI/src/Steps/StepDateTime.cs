/*
 * A page with a date-and-time picker in year-month-day, 24-hour format. Each Initialize resets the
 * picker to the local clock. It has no Validate of its own, so the base returns true and the page
 * never holds the wizard back.
 */
using System;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.GUI.Service;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>The page where the user picks the date and time to set on the device.</summary>
    public class StepDateTime : Step
    {
        private readonly DateTimePicker pickerDateTime;

        public StepDateTime(StepManager sm)
        {
            FlowLayoutPanel flow = AddGroup("steps.StepDateTime.caption");
            pickerDateTime = new DateTimePicker { Format = DateTimePickerFormat.Custom, CustomFormat = "yyyy-MM-dd HH:mm:ss", Width = 200 };
            flow.Controls.Add(pickerDateTime);
        }

        public override void Initialize()
        {
            base.Initialize();
            pickerDateTime.Value = DateTime.Now;
        }
    }
}
