// Stand-in for WPF's PresentationCore assembly (see RoutedEventArgs.cs): lets methods that set the wait cursor load.
namespace System.Windows.Input
{
    public sealed class Cursor { }

    public static class Cursors
    {
        public static Cursor Wait { get { return null; } }
    }
}
