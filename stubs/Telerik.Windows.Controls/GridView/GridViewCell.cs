// Stand-in for Telerik UI for WPF: a data cell; its DataContext is the row's item.
namespace Telerik.Windows.Controls.GridView
{
    public class GridViewCell : GridViewCellBase
    {
    }
}
