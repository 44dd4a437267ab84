// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): the control base, with the
// members that code run by the tests names, so that its methods compile under Mono.
namespace System.Windows.Controls
{
    public class Control
    {
        public int TabIndex { get; set; }
    }
}
