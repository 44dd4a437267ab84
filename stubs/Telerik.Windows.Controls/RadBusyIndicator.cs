// Stand-in for Telerik UI for WPF: a host of content that can show it busy; nothing sets it busy, so it only shows its content.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadBusyIndicator : ContentControl
    {
    }
}
