// Stand-in for Telerik UI for WPF: the answer of a RadWindow dialog (true: OK).
using System;

namespace Telerik.Windows.Controls
{
    public class WindowClosedEventArgs : EventArgs
    {
        public bool? DialogResult { get; set; }
    }
}
