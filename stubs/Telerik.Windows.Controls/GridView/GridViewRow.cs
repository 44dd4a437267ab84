// Stand-in for Telerik UI for WPF: a row of RadGridView, the source element when a row is dragged.
using System.Windows.Controls;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewRow : ContentControl
    {
    }
}
