// Stand-in for WPF's PresentationCore assembly, which Mono lacks. It is copied beside the tests only (never referenced
// for compiling), so that event argument classes derived from this one load under Mono; on Windows the real assembly wins.
[assembly: System.Reflection.AssemblyVersion("4.0.0.0")]

namespace System.Windows
{
    public class RoutedEventArgs : EventArgs { }
}
