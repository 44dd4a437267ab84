/*
 * Base class for every wizard page. Initialize applies the current theme when one is set,
 * registers this control as the parent, and switches the UI to enabled through the thread-safe
 * helper. A page raises SkipStep through CallSkipStepEvent to ask StepManager to move forward or
 * back.
 */
using System.Windows.Forms;
using CalraVia.GUI.CommonComponents.Protocol;
using CalraVia.Protocol.ProtocolManager.GUI.Common;
using CalraVia.GUI.CommonComponents.ThreadSafety;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    public partial class Step : UserControl
    {
        /// <summary>
        /// StepManager subscribes to this event in its constructor and unsubscribes in its Dispose.
        /// </summary>
        public event SkipStepHandler SkipStep;

        
        public virtual void Initialize()
        {
            if (ProtocolManagerContextGUI.ThemeManager != null)
            {
                ProtocolManagerContextGUI.ThemeManager.ApplyTheme(this);
            }
            // richiamare un metodo che inizializza il parent control in GUICommonComponents...
            GUIHelper.SetParentControl(this);
            ThreadSafetyHelper.SafeUpdateUI(this, new SafeUpdateUICaller(UpdateUI), UIMode.Enabled);
        }

        /// <summary>
        /// Does nothing if no handler is attached.
        /// </summary>
        public void CallSkipStepEvent(Direction dir)
        {
            if (SkipStep != null)
            {
                SkipStep(dir);
            }
        }

        /// <summary>
        /// Enabled restores the default cursor and Disabled shows the wait cursor. Any other mode
        /// is ignored, and overrides can do more.
        /// </summary>
        public virtual void UpdateUI(UIMode uiMode)
        {
            switch (uiMode)
            {
                case UIMode.Enabled:
                    ThreadSafetyHelper.SafeChangeCursor(this, Cursors.Default);
                    break;
                case UIMode.Disabled:
                    ThreadSafetyHelper.SafeChangeCursor(this, Cursors.WaitCursor);
                    break;
            }
        }

        public virtual void Dispose()
        {
            base.Dispose();
        }

    }

    
}
