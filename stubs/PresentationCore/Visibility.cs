// Stand-in for WPF's PresentationCore assembly (see RoutedEventArgs.cs): lets classes with fields of this type load.
namespace System.Windows
{
    public enum Visibility { Visible, Hidden, Collapsed }
}
