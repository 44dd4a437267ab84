using System.Windows.Threading;

namespace CalraVia.GUI.CommonComponents.ThreadSafety
{
    /// <summary>Runs GUI updates on the thread that owns the control, from whatever thread they come.</summary>
    public static partial class ThreadSafetyHelper
    {
        /// <summary>Runs the update at once on the control's thread, or waits for its dispatcher to run it.</summary>
        public static void SafeUpdateUI(DispatcherObject control, SafeUpdateUICallerMultiParams caller, object[] args)
        {
            if (control.CheckAccess())
                caller(args);
            else
                control.Dispatcher.Invoke(caller, new object[] { args });
        }
    }
}
