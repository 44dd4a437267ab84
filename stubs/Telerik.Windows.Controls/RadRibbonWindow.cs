// Stand-in for Telerik UI for WPF: the window that hosts a ribbon. A plain WPF Window.
using System.Windows;

namespace Telerik.Windows.Controls
{
    public class RadRibbonWindow : Window
    {
    }
}
