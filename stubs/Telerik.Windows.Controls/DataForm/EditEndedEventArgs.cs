// Stand-in for Telerik UI for WPF: tells how an edit of a RadDataForm ended.
using System;

namespace Telerik.Windows.Controls.Data.DataForm
{
    public class EditEndedEventArgs : EventArgs
    {
        public EditAction EditAction { get; set; }
    }
}
