// Stand-in for Telerik UI for WPF: a tool bar, an ItemsControl showing its items in a row.
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadToolBar : ItemsControl
    {
        public RadToolBar()
        {
            ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(WrapPanel)));
        }
    }
}
