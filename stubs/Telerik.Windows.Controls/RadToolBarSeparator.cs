// Stand-in for Telerik UI for WPF: the separator between groups of a RadToolBar.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadToolBarSeparator : Separator
    {
    }
}
