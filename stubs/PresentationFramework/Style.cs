// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): lets classes with fields of this type load.
namespace System.Windows
{
    public class Style { }
}
