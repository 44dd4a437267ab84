// Stand-in for Telerik UI for WPF: a grouping added to or removed from a grid.
using System;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewGroupedEventArgs : EventArgs
    {
    }
}
