// Stand-in for Telerik UI for WPF: the items that a RadGridView's selection gained and lost.
using System;
using System.Collections;

namespace Telerik.Windows.Controls
{
    public class SelectionChangeEventArgs : EventArgs
    {
        public IList AddedItems { get; set; }

        public IList RemovedItems { get; set; }
    }
}
