// Stand-in for Telerik UI for WPF: the arguments of a drag or drop query, whose handler answers in QueryResult.
using System.Windows;

namespace Telerik.Windows.Controls.DragDrop
{
    public class DragDropQueryEventArgs : DragDropEventArgs
    {
        public DragDropQueryEventArgs(RoutedEvent routedEvent, object source, DragDropOptions options) : base(routedEvent, source, options)
        {
        }

        public bool? QueryResult { get; set; }
    }
}
