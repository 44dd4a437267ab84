// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): lets classes with fields of this type load,
// and methods that set an element's cursor compile under Mono.
namespace System.Windows
{
    public class FrameworkElement
    {
        public System.Windows.Input.Cursor Cursor { get; set; }
    }
}
