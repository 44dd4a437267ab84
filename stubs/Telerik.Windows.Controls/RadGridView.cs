// Stand-in for Telerik UI for WPF: the data grid (see GridView/GridViewDataControl).
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows.Controls
{
    public class RadGridView : GridViewDataControl
    {
    }
}
