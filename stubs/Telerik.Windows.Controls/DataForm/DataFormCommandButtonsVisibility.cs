// Stand-in for Telerik UI for WPF: which command buttons a RadDataForm shows.
using System;

namespace Telerik.Windows.Controls.Data.DataForm
{
    [Flags]
    public enum DataFormCommandButtonsVisibility
    {
        None = 0,
        Add = 1,
        Edit = 2,
        Delete = 4,
        Commit = 8,
        Cancel = 16,
        Navigation = 32,
        All = Add | Edit | Delete | Commit | Cancel | Navigation
    }
}
