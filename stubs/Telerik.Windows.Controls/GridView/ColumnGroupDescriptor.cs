// Stand-in for Telerik UI for WPF: groups a grid's rows by the values of one column.
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls.GridView
{
    public class ColumnGroupDescriptor : IGroupDescriptor
    {
        public Telerik.Windows.Controls.GridViewColumn Column { get; set; }
    }
}
