// Stand-in for Telerik UI for WPF: the grid's groupings and filters, held as lists (the stand-in draws
// neither), the selected items, and the events of a cell edit and of a grouping.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls
{
    public partial class RadGridView
    {
        public ObservableCollection<IGroupDescriptor> GroupDescriptors { get; } = new ObservableCollection<IGroupDescriptor>();

        public ObservableCollection<IFilterDescriptor> FilterDescriptors { get; } = new ObservableCollection<IFilterDescriptor>();

        public event EventHandler<GridViewCellValidatingEventArgs> CellValidating;

        public event EventHandler<GridViewGroupedEventArgs> Grouped;

        /// <summary>The selected items, as a list of their own.</summary>
        public new IList<object> SelectedItems
        {
            get { return base.SelectedItems.Cast<object>().ToList(); }
        }

        /// <summary>Groups are not drawn, so there is none to expand.</summary>
        public void ExpandAllGroups()
        {
        }
    }
}
