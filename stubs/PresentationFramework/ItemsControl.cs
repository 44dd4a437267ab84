// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): lets classes derived from this type load.
namespace System.Windows.Controls
{
    public class ItemsControl { }
}
