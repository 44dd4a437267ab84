// Stand-in for Telerik UI for WPF: a theme of the library's controls (the stand-in controls keep the WPF look).
namespace Telerik.Windows.Controls
{
    public class Theme
    {
    }
}
