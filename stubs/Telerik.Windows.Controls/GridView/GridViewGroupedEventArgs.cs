// Stand-in for Telerik UI for WPF: a grouping added to or removed from a grid.
using System;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewGroupedEventArgs : EventArgs
    {
        public IGroupDescriptor GroupDescriptor { get; set; }
    }
}
