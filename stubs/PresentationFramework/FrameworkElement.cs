// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): lets classes with fields of this type load,
// and the methods that set a window's width or an element's cursor compile under Mono.
namespace System.Windows
{
    public class FrameworkElement
    {
        public double Width { get; set; }
        public System.Windows.Input.Cursor Cursor { get; set; }
    }
}
