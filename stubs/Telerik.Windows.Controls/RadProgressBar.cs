// Stand-in for Telerik UI for WPF: the progress bar. A plain WPF ProgressBar.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadProgressBar : ProgressBar
    {
    }
}
