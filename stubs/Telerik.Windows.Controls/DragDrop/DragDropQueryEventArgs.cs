// Stand-in for Telerik UI for WPF: the arguments of a drag or drop query; QueryResult allows or refuses it.
namespace Telerik.Windows.Controls.DragDrop
{
    public class DragDropQueryEventArgs : DragDropEventArgs
    {
        public bool? QueryResult { get; set; }
    }
}
