// Stand-in for Telerik UI for WPF: the library's label, a WPF Label.
namespace Telerik.Windows.Controls
{
    public class Label : System.Windows.Controls.Label
    {
    }
}
