// Stand-in for Telerik UI for WPF: the arguments of the drag and drop manager's events.
using System.Windows;

namespace Telerik.Windows.Controls.DragDrop
{
    public class DragDropEventArgs : RadRoutedEventArgs
    {
        public DragDropEventArgs(RoutedEvent routedEvent, object source, DragDropOptions options) : base(routedEvent, source)
        {
            Options = options;
        }

        public DragDropOptions Options { get; private set; }
    }
}
