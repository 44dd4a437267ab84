// Stand-in for Telerik UI for WPF: tells how an edit of a RadDataForm is ending; Cancel keeps it going.
using System.ComponentModel;

namespace Telerik.Windows.Controls.Data.DataForm
{
    public class EditEndingEventArgs : CancelEventArgs
    {
        public EditAction EditAction { get; set; }
    }
}
