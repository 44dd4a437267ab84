// Stand-in for Telerik UI for WPF: the grid control under RadGridView. It selects whole rows (SelectedCells
// gives one cell a selected row) and shows its cells read only, so no cell edit begins and CommitEdit has
// nothing to commit. SelectionChanged carries the library's argument type; Rebind shows the items anew.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewDataControl : ListView
    {
        public GridViewDataControl()
        {
            base.SelectionChanged += (sender, e) =>
            {
                if (SelectionChanged != null && e.OriginalSource == this)
                    SelectionChanged(this, new SelectionChangeEventArgs { AddedItems = e.AddedItems, RemovedItems = e.RemovedItems });
            };
        }

        public new event EventHandler<SelectionChangeEventArgs> SelectionChanged;

        public event EventHandler<GridViewBeginningEditRoutedEventArgs> BeginningEdit;

        public bool IsReadOnly { get; set; }

        public IList<GridViewCellInfo> SelectedCells
        {
            get { return SelectedItems.Cast<object>().Select(item => new GridViewCellInfo { Item = item }).ToList(); }
        }

        public bool CommitEdit()
        {
            return true;
        }

        public void Rebind()
        {
            Items.Refresh();
        }
    }
}
