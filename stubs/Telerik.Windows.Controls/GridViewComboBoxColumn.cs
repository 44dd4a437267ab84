// Stand-in for Telerik UI for WPF: a column whose bound member is a value of ItemsSource (found by
// SelectedValueMemberPath); each cell shows that item's DisplayMemberPath in a combo box.
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    public class GridViewComboBoxColumn : GridViewBoundColumnBase
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(IEnumerable), typeof(GridViewComboBoxColumn));

        /// <summary>The items; cells shown already take a new list.</summary>
        public IEnumerable ItemsSource
        {
            get { return (IEnumerable)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public string DisplayMemberPath { get; set; }

        public string SelectedValueMemberPath { get; set; }

        internal override FrameworkElementFactory CreateCell()
        {
            FrameworkElementFactory box = new FrameworkElementFactory(typeof(ComboBox));
            box.SetBinding(ItemsControl.ItemsSourceProperty, new Binding("ItemsSource") { Source = this });
            box.SetValue(ItemsControl.DisplayMemberPathProperty, DisplayMemberPath);
            box.SetValue(Selector.SelectedValuePathProperty, SelectedValueMemberPath);
            box.SetValue(UIElement.IsEnabledProperty, false);
            if (DataMemberBinding != null)
                box.SetBinding(Selector.SelectedValueProperty, DataMemberBinding);
            return box;
        }
    }
}
