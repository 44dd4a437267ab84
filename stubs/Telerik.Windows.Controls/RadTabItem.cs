// Stand-in for Telerik UI for WPF: one tab of a RadTabControl.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadTabItem : TabItem
    {
    }
}
