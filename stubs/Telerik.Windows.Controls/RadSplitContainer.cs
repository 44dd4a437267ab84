// Stand-in for Telerik UI for WPF: a container of pane groups inside RadDocking. A DockPanel whose
// last pane group fills it; its Width sets the room it takes in the docking host.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadSplitContainer : DockPanel
    {
    }
}
