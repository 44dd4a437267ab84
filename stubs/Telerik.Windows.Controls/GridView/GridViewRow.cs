// Stand-in for Telerik UI for WPF: the container of one row of a grid.
using System.Windows.Controls;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewRow : ListViewItem
    {
    }
}
