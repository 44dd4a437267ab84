// Stand-in for Telerik UI for WPF: what is dragged (payload, source element, cue) and the stage reached.
using System.Windows;

namespace Telerik.Windows.Controls.DragDrop
{
    public class DragDropOptions
    {
        public FrameworkElement Source { get; set; }

        internal FrameworkElement Destination { get; set; }

        public object Payload { get; set; }

        public object DragCue { get; set; }

        public DragStatus Status { get; set; }
    }
}
