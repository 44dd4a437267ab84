// Stand-in for Telerik UI for WPF: one pane of a RadPaneGroup. A TabItem: Header is its title, Content what it shows.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadPane : TabItem
    {
    }
}
