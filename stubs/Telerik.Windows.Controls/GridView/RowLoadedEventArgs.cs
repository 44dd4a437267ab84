// Stand-in for Telerik UI for WPF: tells that a row of a RadGridView is shown; Row's DataContext is its item.
using System;
using System.Windows.Controls;

namespace Telerik.Windows.Controls.GridView
{
    public class RowLoadedEventArgs : EventArgs
    {
        public RowLoadedEventArgs(Control row)
        {
            Row = row;
        }

        public Control Row { get; private set; }
    }
}
