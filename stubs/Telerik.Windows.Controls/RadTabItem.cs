// Stand-in for Telerik UI for WPF: one tab of a RadTabControl. A TabItem: Header is its title, Content what it shows.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadTabItem : TabItem
    {
    }
}
