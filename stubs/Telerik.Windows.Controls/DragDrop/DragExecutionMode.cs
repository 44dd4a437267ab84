// Stand-in for Telerik UI for WPF: when the drag and drop manager starts a drag.
namespace Telerik.Windows.Controls.DragDrop
{
    public enum DragExecutionMode
    {
        Delay
    }
}
