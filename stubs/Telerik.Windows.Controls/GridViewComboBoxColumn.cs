// Stand-in for Telerik UI for WPF: a column of a RadGridView whose value is chosen in a combo box of ItemsSource.
using System.Windows.Controls;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    public class GridViewComboBoxColumn : DataGridComboBoxColumn
    {
        public string UniqueName { get; set; }

        public Binding DataMemberBinding
        {
            get { return SelectedValueBinding as Binding; }
            set { SelectedValueBinding = value; }
        }

        public string SelectedValueMemberPath
        {
            get { return SelectedValuePath; }
            set { SelectedValuePath = value; }
        }
    }
}
