// Stand-in for Telerik UI for WPF: the arguments of a drag or drop event of the old drag-and-drop manager.
using System.Windows;

namespace Telerik.Windows.Controls.DragDrop
{
    public class DragDropEventArgs : RoutedEventArgs
    {
        public DragDropOptions Options { get; set; }
    }
}
