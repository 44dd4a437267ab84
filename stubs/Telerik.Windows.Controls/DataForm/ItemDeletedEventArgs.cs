// Stand-in for Telerik UI for WPF: the item that a RadDataForm deleted.
using System;

namespace Telerik.Windows.Controls.Data.DataForm
{
    public class ItemDeletedEventArgs : EventArgs
    {
        public object DeletedItem { get; set; }
    }
}
