// Stand-in for Telerik UI for WPF: a cell of a RadGridView is about to be edited; Cancel stops it.
using System.ComponentModel;

namespace Telerik.Windows.Controls
{
    public class GridViewBeginningEditRoutedEventArgs : CancelEventArgs
    {
    }
}
