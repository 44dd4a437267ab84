// Stand-in for Telerik UI for WPF: the control in which a column's filter is chosen. A Control; the
// stand-in grid draws no filters, so it is only held by its column.
using System.Windows.Controls;

namespace Telerik.Windows.Controls.GridView
{
    public class FilteringControl : Control
    {
    }
}
