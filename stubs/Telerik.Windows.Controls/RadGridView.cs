// Stand-in for Telerik UI for WPF: a grid of rows. A ListView whose view shows the visible Columns of
// the ItemsSource's items, each cell a GridViewCell (double-clicking one raises
// GridViewCellBase.CellDoubleClickEvent); RowLoaded comes for each row shown. The columns are always
// those in Columns; filtering, grouping and row indicators are not drawn.
using System;
using System.Collections;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows.Controls
{
    public partial class RadGridView : GridViewDataControl
    {
        public RadGridView()
        {
            Columns = new GridViewColumnCollection();
            ShowColumnHeaders = true;
        }

        public event EventHandler<RowLoadedEventArgs> RowLoaded;

        public GridViewColumnCollection Columns { get; }

        public bool AutoGenerateColumns { get; set; }

        /// <summary>The width of the columns that set none.</summary>
        public GridViewLength ColumnWidth { get; set; }

        public bool IsFilteringAllowed { get; set; }

        public Visibility RowIndicatorVisibility { get; set; }

        public bool ShowColumnHeaders { get; set; }

        public bool ShowGroupPanel { get; set; }

        public double RowHeight { get; set; }

        public Style HeaderRowStyle { get; set; }

        protected override void OnItemsSourceChanged(IEnumerable oldValue, IEnumerable newValue)
        {
            base.OnItemsSourceChanged(oldValue, newValue);
            var view = new System.Windows.Controls.GridView { ColumnHeaderContainerStyle = HeaderRowStyle };
            if (!ShowColumnHeaders)
            {
                view.ColumnHeaderContainerStyle = new Style(typeof(GridViewColumnHeader));
                view.ColumnHeaderContainerStyle.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed));
            }
            foreach (GridViewColumn column in Columns.Where(c => c.IsVisible))
            {
                GridViewLength width = column.Width.UnitType == GridViewLengthUnitType.Auto ? ColumnWidth : column.Width;
                column.Shown = new System.Windows.Controls.GridViewColumn
                {
                    Header = column.Header,
                    HeaderContainerStyle = column.HeaderCellStyle,
                    Width = width.UnitType == GridViewLengthUnitType.Pixel ? width.Value : double.NaN,
                    CellTemplate = new DataTemplate { VisualTree = column.CreateCell() }
                };
                view.Columns.Add(column.Shown);
            }
            View = view;
        }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            if (RowHeight > 0)
                ((FrameworkElement)element).Height = RowHeight;
            RowLoaded?.Invoke(this, new RowLoadedEventArgs((Control)element));
        }
    }
}
