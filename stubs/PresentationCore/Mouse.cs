// Stand-in for WPF's PresentationCore assembly (see RoutedEventArgs.cs): the wait cursor that the program sets
// around device operations; it holds the cursor set, as nothing draws it here.
namespace System.Windows.Input
{
    public sealed class Cursor
    {
    }

    public static class Cursors
    {
        public static Cursor Wait { get; } = new Cursor();
    }

    public static class Mouse
    {
        public static Cursor OverrideCursor { get; set; }
    }
}
