// Stand-in for Telerik UI for WPF: a RadDataForm is about to add an item; Cancel stops it.
using System.ComponentModel;

namespace Telerik.Windows.Controls.Data.DataForm
{
    public class AddingNewItemEventArgs : CancelEventArgs
    {
    }
}
