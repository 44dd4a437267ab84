// Stand-in for Telerik UI for WPF: a column whose cells show a member of the row's item, through DataMemberBinding.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    public abstract class GridViewBoundColumnBase : GridViewColumn
    {
        public Binding DataMemberBinding { get; set; }

        /// <summary>The control that filters the column's values (used when the column IsFilterable).</summary>
        public GridView.FilteringControl FilteringControl { get; set; }

        internal override FrameworkElementFactory CreateCell()
        {
            FrameworkElementFactory cell = base.CreateCell();
            if (DataMemberBinding != null)
                cell.SetBinding(ContentControl.ContentProperty, DataMemberBinding);
            return cell;
        }
    }
}
