// Stand-in for Telerik UI for WPF: a field of a RadDataForm that chooses its value in a RadComboBox.
using System.Collections;
using System.Windows;

namespace Telerik.Windows.Controls
{
    public class DataFormComboBoxField : DataFormDataField
    {
        public IEnumerable ItemsSource { get; set; }

        public string DisplayMemberPath { get; set; }

        public string SelectedValuePath { get; set; }

        protected override FrameworkElement CreateEditor()
        {
            RadComboBox box = new RadComboBox { ItemsSource = ItemsSource, DisplayMemberPath = DisplayMemberPath, SelectedValuePath = SelectedValuePath };
            if (DataMemberBinding != null)
                box.SetBinding(System.Windows.Controls.Primitives.Selector.SelectedValueProperty, DataMemberBinding);
            return box;
        }
    }
}
