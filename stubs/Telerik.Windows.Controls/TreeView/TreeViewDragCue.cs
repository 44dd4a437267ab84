// Stand-in for Telerik UI for WPF: the drag cue that lists the dragged items and says whether they may be dropped.
using System.Windows.Controls;

namespace Telerik.Windows.Controls.TreeView
{
    public class TreeViewDragCue : ItemsControl
    {
        public object DragActionContent { get; set; }

        public bool IsDropPossible { get; set; }
    }
}
