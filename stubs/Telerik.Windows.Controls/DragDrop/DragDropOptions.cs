// Stand-in for Telerik UI for WPF: what a drag of the old drag-and-drop manager carries.
namespace Telerik.Windows.Controls.DragDrop
{
    public class DragDropOptions
    {
        public DragStatus Status { get; set; }

        public object Source { get; set; }

        public object Payload { get; set; }

        public object DragCue { get; set; }
    }
}
