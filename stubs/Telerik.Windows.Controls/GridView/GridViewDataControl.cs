// Stand-in for Telerik UI for WPF: the grid control under RadGridView. It selects whole rows (SelectedCells
// gives one cell a selected row) and shows its cells read only, so no cell edit begins and CommitEdit has
// nothing to commit. SelectionChanged carries the library's argument type; Rebind shows the items anew.
// A RadGridView that AutoGenerateColumns and has no columns gets one a property of its items.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Data;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewDataControl : ListView
    {
        public GridViewDataControl()
        {
            base.SelectionChanged += (sender, e) =>
            {
                if (SelectionChanged != null && e.OriginalSource == this)
                    SelectionChanged(this, new SelectionChangeEventArgs());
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

        protected override void OnItemsSourceChanged(IEnumerable oldValue, IEnumerable newValue)
        {
            base.OnItemsSourceChanged(oldValue, newValue);
            RadGridView grid = this as RadGridView;
            if (grid == null || !grid.AutoGenerateColumns || grid.Columns.Count > 0 || newValue == null)
                return;
            IEnumerable items = newValue is IListSource ? ((IListSource)newValue).GetList() : newValue;
            object first = items.Cast<object>().FirstOrDefault();
            PropertyDescriptorCollection properties = items is ITypedList ? ((ITypedList)items).GetItemProperties(null)
                : first != null ? TypeDescriptor.GetProperties(first) : PropertyDescriptorCollection.Empty;
            foreach (PropertyDescriptor property in properties)
                grid.Columns.Add(new GridViewDataColumn { UniqueName = property.Name, Header = property.Name, DataMemberBinding = new Binding(property.Name) });
        }

        public void Rebind()
        {
            Items.Refresh();
        }
    }
}
