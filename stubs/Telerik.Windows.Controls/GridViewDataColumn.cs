// Stand-in for Telerik UI for WPF: a column that shows the bound member of each row as text.
namespace Telerik.Windows.Controls
{
    public class GridViewDataColumn : GridViewBoundColumnBase
    {
    }
}
