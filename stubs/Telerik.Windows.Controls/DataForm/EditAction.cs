// Stand-in for Telerik UI for WPF: how an edit of a RadDataForm ends.
namespace Telerik.Windows.Controls.Data.DataForm
{
    public enum EditAction
    {
        Commit,
        Cancel
    }
}
