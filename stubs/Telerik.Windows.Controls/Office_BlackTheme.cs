// Stand-in for Telerik UI for WPF: the Office black theme.
namespace Telerik.Windows.Controls
{
    public class Office_BlackTheme : Theme
    {
    }
}
