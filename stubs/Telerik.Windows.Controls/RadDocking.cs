// Stand-in for Telerik UI for WPF: the docking host. A DockPanel: its split containers dock one after
// the other (left by default, or as DockPanel.Dock says) and the last one fills the rest.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadDocking : DockPanel
    {
    }
}
