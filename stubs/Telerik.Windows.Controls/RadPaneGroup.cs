// Stand-in for Telerik UI for WPF: a group of panes shown as tabs. A TabControl holding RadPane items.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadPaneGroup : TabControl
    {
    }
}
