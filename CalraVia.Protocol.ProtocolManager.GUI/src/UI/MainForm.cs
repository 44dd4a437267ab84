/*
 * The dialog that hosts the wizard. The constructor builds a page area and a button bar, creates
 * the StepManager from the shared multi-device info, and adds every page to the same panel, each
 * filling it. Back and Next ask the StepManager to move and then refresh the buttons. The buttons
 * are also refreshed when the context reports an operation status change. The form subscribes to
 * that event and registers for localization when it is created, and Dispose undoes both.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.GUI.Common;
using CalraVia.Protocol.ProtocolManager.GUI.Internationalization;
using CalraVia.Protocol.ProtocolManager.GUI.Service;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;

namespace CalraVia.Protocol.ProtocolManager.GUI.UI
{
    /// <summary>
    /// The wizard's window: shows the pages of the StepManager one at a time, moves with Back and Next,
    /// and ends with OK (OkCancelButtonMode OK), once every operation has its result, or Cancel (Confirm).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public class MainForm : Form, LocalizedObj
    {
        private readonly StepManager _stepManager;
        private readonly Panel _stepPanel;
        private readonly Button buttonPrev;
        private readonly Button buttonNext;
        private readonly Button buttonOK;
        private readonly Button buttonCancel;

        public MainForm(string caption, bool isMultiDevice)
        {
            SuspendLayout();
            Text = caption;
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(610, 380);
            StartPosition = FormStartPosition.CenterParent;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;

            _stepPanel = new Panel { Dock = DockStyle.Fill };
            // A right-to-left flow places the first-added button at the right edge, so the bar
            // reads Back, Next, OK, Cancel from left to right.
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 40, FlowDirection = FlowDirection.RightToLeft };
            buttonCancel = new Button();
            buttonOK = new Button();
            buttonNext = new Button();
            buttonPrev = new Button();
            buttons.Controls.AddRange(new Control[] { buttonCancel, buttonOK, buttonNext, buttonPrev });
            Controls.Add(_stepPanel);
            Controls.Add(buttons);
            // These handlers read _stepManager only when clicked, which is after it is assigned
            // further down.
            buttonPrev.Click += delegate { _stepManager.Prev(); UpdateButtons(); };
            buttonNext.Click += delegate { _stepManager.Next(); UpdateButtons(); };
            buttonOK.Click += buttonOK_Click;
            buttonCancel.Click += buttonCancel_Click;

            // Confirm is the starting result mode. Only the OK button switches it to OK.
            ProtocolManagerContextGUI.OkCancelButtonMode = OKCancelMode.Confirm;
            _stepManager = new StepManager(ProtocolManagerContext.MultiDevInfo, isMultiDevice);
            // Every page is docked to fill the same panel, so the pages overlap there.
            foreach (Control step in _stepManager.StepList)
            {
                step.Dock = DockStyle.Fill;
                _stepPanel.Controls.Add(step);
            }
            ProtocolManagerContext.OperationStatusChanged += Context_OperationStatusChanged;
            InternationalizationHandler.AddObject(this);
            if (ProtocolManagerContextGUI.ThemeManager != null)
                ProtocolManagerContextGUI.ThemeManager.ApplyTheme(this);
            ResumeLayout(false);
        }

        internal StepManager StepManager
        {
            get { return _stepManager; }
        }

        public void Localize()
        {
            buttonPrev.Text = ProtocolManagerContext.RM.GetString("mainForm.prev");
            buttonNext.Text = ProtocolManagerContext.RM.GetString("mainForm.next");
            buttonOK.Text = ProtocolManagerContext.RM.GetString("mainForm.ok");
            buttonCancel.Text = ProtocolManagerContext.RM.GetString("mainForm.cancel");
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            // Localization and the first page's Initialize wait until the form is shown. The
            // buttons are then set from that page.
            InternationalizationHandler.Internationalization();
            _stepManager.InitCurrentStep();
            UpdateButtons();
        }

        private void Context_OperationStatusChanged(OperationStatus status)
        {
            // BeginInvoke posts the refresh to the form's thread. It needs a created handle on a
            // form that is not disposed, so an event that arrives before the handle exists or
            // after disposal is dropped.
            if (IsHandleCreated && !IsDisposed)
                BeginInvoke((MethodInvoker)UpdateButtons);
        }

        /// <summary>
        /// While an operation runs, no button is enabled. Back is off on the first and last pages,
        /// and Next is off on the last. OK needs the last page and a result other than NotExecuted
        /// for every operation of every device. For example, two devices, one of them with an
        /// operation still NotExecuted, keep OK disabled.
        /// </summary>
        private void UpdateButtons()
        {
            Step step = _stepManager.CurrentStep;
            bool idle = !ProtocolManagerContext.IsRunning;
            buttonPrev.Enabled = idle && !step.IsFirst() && !step.IsLast();
            buttonNext.Enabled = idle && !step.IsLast();
            buttonOK.Enabled = idle && step.IsLast() && ProtocolManagerContext.MultiDevInfo.DeviceInfos
                .SelectMany(d => d.Operations).All(op => op.OpResult != OperationResult.NotExecuted);
            buttonCancel.Enabled = idle;
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // Setting DialogResult closes the modal form. The mode tells the host that OK ended
            // the wizard.
            ProtocolManagerContextGUI.OkCancelButtonMode = OKCancelMode.OK;
            DialogResult = DialogResult.OK;
        }

        private void buttonCancel_Click(object sender, EventArgs e)
        {
            ProtocolManagerContextGUI.OkCancelButtonMode = OKCancelMode.Confirm;
            DialogResult = DialogResult.Cancel;
            // When the host asked for it, Cancel also ends the application.
            if (ProtocolManagerContextGUI.CancelClosesApplication)
                Application.Exit();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Closing by any means, the title bar included, is refused while an operation runs.
            e.Cancel = ProtocolManagerContext.IsRunning;
            base.OnFormClosing(e);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                ProtocolManagerContext.OperationStatusChanged -= Context_OperationStatusChanged;
                // Once the form is disposed, the context's run mode goes back to Background.
                ProtocolManagerContext.RunMode = ProtocolManagerContext.RunningMode.Background;
                InternationalizationHandler.RemoveObject(this);
                // Pages that implement LocalizedObj are unregistered before the StepManager is
                // disposed.
                foreach (Control step in _stepManager.StepList)
                    if (step is LocalizedObj)
                        InternationalizationHandler.RemoveObject((LocalizedObj)step);
                _stepManager.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
