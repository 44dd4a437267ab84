// Stand-in for Telerik UI for WPF: the argument of a RadGridView's SelectionChanged (no handler reads the items gained and lost).
using System;

namespace Telerik.Windows.Controls
{
    public class SelectionChangeEventArgs : EventArgs
    {
    }
}
