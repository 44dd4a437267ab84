// Stand-in for Telerik UI for WPF: the filter set on one column of a grid.
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls.GridView
{
    public class ColumnFilterDescriptor : IFilterDescriptor
    {
    }
}
