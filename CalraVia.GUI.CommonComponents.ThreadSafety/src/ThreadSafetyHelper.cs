using System.Windows.Threading;

namespace CalraVia.GUI.CommonComponents.ThreadSafety
{
    /// <summary>Runs GUI updates on the thread that owns the control, from whatever thread they come.</summary>
    public static partial class ThreadSafetyHelper
    {
        /// <summary>The WPF update: see ThreadSafetyHelperWpf.SafeUpdateUI.</summary>
        public static void SafeUpdateUI(DispatcherObject control, SafeUpdateUICallerMultiParams caller, object[] args)
        {
            ThreadSafetyHelperWpf.SafeUpdateUI(control, caller, args);
        }
    }
}
