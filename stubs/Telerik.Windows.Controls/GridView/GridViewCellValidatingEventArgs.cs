// Stand-in for Telerik UI for WPF: a cell's new value before the grid commits it; IsValid = false refuses it.
using System;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewCellValidatingEventArgs : EventArgs
    {
        public Telerik.Windows.Controls.GridViewColumn Column { get; set; }

        /// <summary>The item of the row whose cell is edited.</summary>
        public object Item { get; set; }

        public object NewValue { get; set; }

        public bool IsValid { get; set; } = true;
    }
}
