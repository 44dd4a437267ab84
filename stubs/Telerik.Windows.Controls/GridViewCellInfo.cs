// Stand-in for Telerik UI for WPF: a cell of a RadGridView, known by the row's item.
namespace Telerik.Windows.Controls
{
    public class GridViewCellInfo
    {
        public object Item { get; set; }
    }
}
