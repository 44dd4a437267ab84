// Stand-in for Telerik UI for WPF: the columns of a RadGridView; what it holds is shown by the grid, and a column can be
// found by its UniqueName.
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class GridViewColumnCollection : ObservableCollection<DataGridColumn>
    {
        private readonly ObservableCollection<DataGridColumn> _shown;

        public GridViewColumnCollection(ObservableCollection<DataGridColumn> shown)
        {
            _shown = shown;
        }

        public DataGridColumn this[string uniqueName]
        {
            get
            {
                return this.FirstOrDefault(c => (c is GridViewDataColumn ? ((GridViewDataColumn)c).UniqueName
                    : c is GridViewComboBoxColumn ? ((GridViewComboBoxColumn)c).UniqueName : null) == uniqueName);
            }
        }

        protected override void InsertItem(int index, DataGridColumn item)
        {
            base.InsertItem(index, item);
            _shown.Insert(index, item);
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            _shown.RemoveAt(index);
        }

        protected override void SetItem(int index, DataGridColumn item)
        {
            base.SetItem(index, item);
            _shown[index] = item;
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            _shown.Clear();
        }
    }
}
