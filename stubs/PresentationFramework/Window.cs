// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): lets the main window's class load, and the message boxes that look for their owner's window.
namespace System.Windows
{
    public class Window
    {
        /// <summary>No element stands in a window here: the message boxes over it are shown on their own.</summary>
        public static Window GetWindow(DependencyObject dependencyObject)
        {
            return null;
        }
    }
}
