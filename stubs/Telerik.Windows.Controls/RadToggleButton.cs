// Stand-in for Telerik UI for WPF: a button that stays checked or unchecked.
using System.Windows.Controls.Primitives;

namespace Telerik.Windows.Controls
{
    public class RadToggleButton : ToggleButton
    {
    }
}
