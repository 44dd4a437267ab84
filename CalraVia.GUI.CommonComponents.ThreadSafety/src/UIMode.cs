/*
 * Defines the UI states, plus two aliases that share the values of EnabledUI and BusyUI.
 */
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Windows;
using CalraVia.Core;

namespace CalraVia.GUI.CommonComponents.ThreadSafety
{
    public enum UIMode
    {
        /// <summary>
        /// Value 0, so default(UIMode) is Undefined.
        /// </summary>
        Undefined,
        EnabledUI,
        BusyUI,
        FaildUI,

        // names used by callers
        Enabled = EnabledUI,
        /// <summary>
        /// Disabled and BusyUI are the same value and compare equal.
        /// </summary>
        Disabled = BusyUI
    }
}
