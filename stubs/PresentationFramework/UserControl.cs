// Stand-in for WPF's PresentationFramework assembly, which Mono lacks. It is copied beside the
// tests only (never referenced for compiling), so that classes whose signatures name these WPF
// types can load under Mono; on Windows the real assembly in the GAC takes precedence.
[assembly: System.Reflection.AssemblyVersion("4.0.0.0")]

namespace System.Windows.Controls
{
    public class UserControl { }
}
