// Stand-in for Telerik UI for WPF: the stage of a drag and drop that a handler is asked about.
namespace Telerik.Windows.Controls.DragDrop
{
    public enum DragStatus
    {
        DragQuery,
        DragInProgress,
        DragComplete,
        DragCancel,
        DropSourceQuery,
        DropDestinationQuery,
        DropPossible,
        DropImpossible,
        DropComplete
    }
}
