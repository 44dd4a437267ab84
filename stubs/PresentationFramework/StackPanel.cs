// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): lets classes with fields of this type load.
namespace System.Windows.Controls
{
    public class StackPanel { }
}
