/*
 * Provides a step-by-step navigation bar made of three outer buttons (back, next, home), a step
 * text box and a bar of nine inner editing buttons. Host code drives the display through setter
 * methods that change enabled state, visibility, tooltips and step text. Each button's click
 * handler re-raises the click through a matching public event, passing the original sender and
 * arguments unchanged. The named controls are created by InitializeComponent, so every other
 * member relies on the constructor having run it first. The inner bar starts hidden and appears
 * only after a call to SetInnerButtonBarVisiblity(true).
 */
using System;
using System.Windows.Controls;

namespace CalraVia.SDC.Gui.Navigation
{
    /// <summary>
    ///     Interaction logic for WizardManager.xaml
    /// </summary>
    public partial class WizardManager : UserControl
    {
        #region Events

        /// <summary>
        ///     Back External Button event
        /// </summary>
        public event EventHandler BTNBackClick;

        /// <summary>
        ///     Home External Button event
        /// </summary>
        public event EventHandler BTNHomeClick;

        /// <summary>
        ///     Next External Button event
        /// </summary>
        public event EventHandler BTNNextClick;

        /// <summary>
        ///     Back innner button event
        /// </summary>
        public event EventHandler BTNInnerBackClick;

        /// <summary>
        ///     Next inner button event
        /// </summary>
        public event EventHandler BTNInnerNextClick;

        /// <summary>
        ///     Move up Button event
        /// </summary>
        public event EventHandler BTNInnerMoveUpClick;

        /// <summary>
        ///     Move down button event
        /// </summary>
        public event EventHandler BTNInnerMoveDownClick;

        /// <summary>
        ///     Cut inner button event
        /// </summary>
        public event EventHandler BTNInnerCutClick;

        /// <summary>
        ///     Paste inner button event
        /// </summary>
        public event EventHandler BTNInnerPasteClick;

        /// <summary>
        ///     Copy inner button event
        /// </summary>
        public event EventHandler BTNInnerCopyClick;

        /// <summary>
        ///     Rearrange inner button event
        /// </summary>
        public event EventHandler BTNInnerRearrangeClick;

        /// <summary>
        ///     Change skin inner button event
        /// </summary>
        public event EventHandler BTNInnerChangeSkinClick;

        #endregion

        /// <summary>
        /// Builds the control and leaves it with tags set and the inner button bar hidden, so the
        /// host sees only the outer navigation buttons and the step text until it opts in.
        /// </summary>
        public WizardManager()
        {
            // Must come first because it creates mainGrid and the buttons that the next two calls
            // dereference.
            InitializeComponent();
            InitializeTags();

            // Only Visible is changed here, so each inner button keeps its default enabled state
            // for when the bar is shown later.
            SetInnerButtonBarVisiblity(false);
        }

        /// <summary>
        /// Gives the grid and each of the twelve buttons a fixed Tag string. Nothing in this class
        /// reads these tags back; they are only stored on the controls.
        /// </summary>
        private void InitializeTags()
        {
            mainGrid.Tag = "standardForm/WPFGrid";

            btnNavigateNext.Tag = "standardForm/buttonsNext24Wpf";
            btnNavigateBack.Tag = "standardForm/buttonsBack24Wpf";
            btnHome.Tag = "standardForm/buttonsHomeSquareWpf";

            btnInnerBack.Tag = "standardForm/buttonsBackSquare24Wpf";
            btnInnerNext.Tag = "standardForm/buttonsNextSquare24Wpf";

            btnInnerDown.Tag = "standardForm/buttonsDownSquare24Wpf";
            btnInnerUp.Tag = "standardForm/buttonsUpSquare24Wpf";

            btnInnerCut.Tag = "standardForm/buttonsCutSquare24Wpf";
            btnInnerPaste.Tag = "standardForm/buttonsPasteSquare24Wpf";
            btnInnerCopy.Tag = "standardForm/buttonsCopySquare24Wpf";
            btnInnerRearrange.Tag = "standardForm/buttonsRearrangeSquare24Wpf";
            btnInnerChangeSkin.Tag = "standardForm/buttonsChangeSkinSquare24Wpf";
        }

        /// <summary>
        /// The outer enable setters take a plain bool and always apply it, unlike the inner
        /// setters, which accept a nullable value.
        /// </summary>
        public void SetBtnBackEnabled(bool enabled)
        {
            btnNavigateBack.Enabled = enabled;
        }

        public void SetBtnNextEnabled(bool enabled)
        {
            btnNavigateNext.Enabled = enabled;
        }

        public void SetBtnHomeEnabled(bool enabled)
        {
            btnHome.Enabled = enabled;
        }

        /// <summary>
        /// Writes the text as given, with no formatting or checks; the numeric overload below
        /// funnels through here.
        /// </summary>
        public void SetStepLabel(string txt)
        {
            textBoxSteps.Text = txt;
        }

        public void SetStepLabel(int currentStep, int stepNumber)
        {
            // Joins the two numbers with a slash, so (2, 5) shows "2/5". Neither value is
            // validated, so (7, 5) shows "7/5" and negative numbers pass straight through.
            var txt = string.Format("{0}/{1}", currentStep, stepNumber);
            SetStepLabel(txt);
        }

        /// <summary>
        /// Applies the same value to all nine inner buttons at once; outer buttons, enabled states
        /// and tooltips are left untouched. Hiding and re-showing therefore restores each button
        /// with the enabled state it had before.
        /// </summary>
        public void SetInnerButtonBarVisiblity(bool visible)
        {
            btnInnerCut.Visible = visible;
            btnInnerBack.Visible = visible;
            btnInnerUp.Visible = visible;
            btnInnerDown.Visible = visible;
            btnInnerNext.Visible = visible;
            btnInnerCopy.Visible = visible;
            btnInnerPaste.Visible = visible;
            btnInnerRearrange.Visible = visible;
            btnInnerChangeSkin.Visible = visible;
        }

        /// <summary>
        /// A null argument leaves the button as it is, so a caller can pass one nullable value per
        /// button and change only the ones it has an opinion on. The same rule holds for every
        /// inner enable setter that follows.
        /// </summary>
        public void SetInnerBackButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerBack.Enabled = enabled.Value;
        }

        public void SetInnerNextButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerNext.Enabled = enabled.Value;
        }

        public void SetInnerUpButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerUp.Enabled = enabled.Value;
        }

        public void SetInnerDownButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerDown.Enabled = enabled.Value;
        }

        public void SetInnerPasteButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerPaste.Enabled = enabled.Value;
        }

        public void SetInnerCutButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerCut.Enabled = enabled.Value;
        }

        public void SetInnerCopyButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerCopy.Enabled = enabled.Value;
        }

        public void SetInnerRearrangeButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerRearrange.Enabled = enabled.Value;
        }

        public void SetInnerChangeSkinButtonEnabled(bool? enabled)
        {
            if (enabled.HasValue)
                btnInnerChangeSkin.Enabled = enabled.Value;
        }

        /// <summary>
        /// A null tooltip is ignored, so the previous tooltip stays in place; any non-null string
        /// replaces it. Every tooltip setter below follows this rule.
        /// </summary>
        public void SetHomeButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnHome.ToolTip = tooltip;
        }

        public void SetNextButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnNavigateNext.ToolTip = tooltip;
        }

        public void SetBackButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnNavigateBack.ToolTip = tooltip;
        }

        public void SetInnerNextButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerNext.ToolTip = tooltip;
        }

        public void SetInnerBackButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerBack.ToolTip = tooltip;
        }

        public void SetInnerUpButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerUp.ToolTip = tooltip;
        }

        public void SetInnerDownButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerDown.ToolTip = tooltip;
        }

        public void SetInnerCutButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerCut.ToolTip = tooltip;
        }

        public void SetInnerPasteButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerPaste.ToolTip = tooltip;
        }

        public void SetInnerCopyButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerCopy.ToolTip = tooltip;
        }

        public void SetInnerRearrangeButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerRearrange.ToolTip = tooltip;
        }

        public void SetInnerChangeSkinButtonTooltip(string tooltip)
        {
            if (tooltip != null)
                btnInnerChangeSkin.ToolTip = tooltip;
        }

        #region Private Event Handle

        /// <summary>
        /// Each handler re-raises its button's click only when the matching event has subscribers,
        /// so a click with no listener does nothing. The sender is the inner button, not this
        /// control, so subscribers that inspect sender receive the button itself.
        /// </summary>
        private void btnNavigateBack_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNBackClick != null)
                BTNBackClick(sender, e);
        }

        private void btnHome_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNHomeClick != null)
                BTNHomeClick(sender, e);
        }

        private void btnNavigateNext_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNNextClick != null)
                BTNNextClick(sender, e);
        }

        private void btnInnerBack_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerBackClick != null)
                BTNInnerBackClick(sender, e);
        }

        private void btnInnerNext_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerNextClick != null)
                BTNInnerNextClick(sender, e);
        }

        private void btnInnerDown_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerMoveDownClick != null)
                BTNInnerMoveDownClick(sender, e);
        }

        private void btnInnerUp_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerMoveUpClick != null)
                BTNInnerMoveUpClick(sender, e);
        }

        private void btnInnerCopy_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerCopyClick != null)
                BTNInnerCopyClick(sender, e);
        }

        private void btnInnerCut_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerCutClick != null)
                BTNInnerCutClick(sender, e);
        }

        private void btnInnerPaste_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerPasteClick != null)
                BTNInnerPasteClick(sender, e);
        }

        /// <summary>
        /// Unlike the handlers above, this handler and the next are public, so outside code can
        /// call them directly to raise the rearrange or change-skin event without a real click.
        /// </summary>
        public void btnInnerRearrange_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerRearrangeClick != null)
                BTNInnerRearrangeClick(sender, e);
        }

        public void btnInnerChangeSkin_ButtonClicked(object sender, EventArgs e)
        {
            if (BTNInnerChangeSkinClick != null)
                BTNInnerChangeSkinClick(sender, e);
        }

        #endregion
    }
}
