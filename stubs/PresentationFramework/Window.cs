// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): lets the main window's class load.
namespace System.Windows
{
    public class Window { }
}
