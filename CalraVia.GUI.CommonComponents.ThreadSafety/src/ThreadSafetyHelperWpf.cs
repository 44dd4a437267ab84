using System.Windows.Threading;

namespace CalraVia.GUI.CommonComponents.ThreadSafety
{
    /// <summary>Runs updates of WPF controls on the thread that owns the control, from whatever thread they come.</summary>
    public static partial class ThreadSafetyHelperWpf
    {
        /// <summary>Runs the update at once on the control's thread, or waits for its dispatcher to run it.</summary>
        public static void SafeUpdateUI(this DispatcherObject control, SafeUpdateUICallerMultiParams caller, params object[] args)
        {
            if (control.CheckAccess())
                caller(args);
            else
                control.Dispatcher.Invoke(caller, new object[] { args });
        }
    }
}
