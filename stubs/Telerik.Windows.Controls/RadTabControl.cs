// Stand-in for Telerik UI for WPF: a tab control. A TabControl holding RadTabItem items.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadTabControl : TabControl
    {
    }
}
