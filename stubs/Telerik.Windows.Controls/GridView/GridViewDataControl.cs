// Stand-in for Telerik UI for WPF: the grid under RadGridView, a WPF DataGrid whose columns can be found by UniqueName.
// Its SelectionChanged and BeginningEdit events carry the library's argument types.
using System;
using System.Windows.Controls;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewDataControl : DataGrid
    {
        public GridViewDataControl()
        {
            Columns = new GridViewColumnCollection(base.Columns);
            base.SelectionChanged += (sender, e) =>
            {
                if (SelectionChanged != null && e.OriginalSource == this)
                    SelectionChanged(this, new SelectionChangeEventArgs { AddedItems = e.AddedItems, RemovedItems = e.RemovedItems });
            };
            base.BeginningEdit += (sender, e) =>
            {
                GridViewBeginningEditRoutedEventArgs args = new GridViewBeginningEditRoutedEventArgs();
                if (BeginningEdit != null)
                    BeginningEdit(this, args);
                e.Cancel = args.Cancel;
            };
        }

        public new GridViewColumnCollection Columns { get; private set; }

        public bool ShowGroupPanel { get; set; }

        public new event EventHandler<SelectionChangeEventArgs> SelectionChanged;

        public new event EventHandler<GridViewBeginningEditRoutedEventArgs> BeginningEdit;

        /// <summary>Reads the items of ItemsSource again.</summary>
        public void Rebind()
        {
            Items.Refresh();
        }
    }
}
