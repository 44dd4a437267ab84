using System.Windows.Forms;

namespace CalraVia.GUI.CommonComponents.ThreadSafety
{
    /// <summary>WinForms overloads: the update runs on the thread that owns the control.</summary>
    public static partial class ThreadSafetyHelper
    {
        private static void OnControlThread(Control control, MethodInvoker action)
        {
            if (control.InvokeRequired)
                control.Invoke(action);
            else
                action();
        }

        public static void SafeUpdateUI(Control control, SafeUpdateUICaller caller, UIMode uiMode)
        {
            OnControlThread(control, () => caller(uiMode));
        }

        public static void SafeChangeCursor(Control control, Cursor cursor)
        {
            OnControlThread(control, () => control.Cursor = cursor);
        }

        public static void SafeResetProgressBar(Control owner, ProgressBar progressBar)
        {
            OnControlThread(owner, () => progressBar.Value = progressBar.Minimum);
        }

        public static void SafeChangeProgressBarStyle(Control owner, ProgressBar progressBar, ProgressBarStyle style)
        {
            OnControlThread(owner, () => progressBar.Style = style);
        }

        public static void SafeUpdateProgressBarValue(Control owner, ProgressBar progressBar, int value)
        {
            OnControlThread(owner, () => progressBar.Value = System.Math.Max(progressBar.Minimum, System.Math.Min(progressBar.Maximum, value)));
        }
    }
}
