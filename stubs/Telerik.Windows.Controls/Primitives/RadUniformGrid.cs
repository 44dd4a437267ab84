// Stand-in for Telerik UI for WPF: a panel of equal cells in Columns columns, a WPF UniformGrid.
using System.Windows.Controls.Primitives;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.Primitives")]

namespace Telerik.Windows.Controls.Primitives
{
    public class RadUniformGrid : UniformGrid
    {
    }
}
