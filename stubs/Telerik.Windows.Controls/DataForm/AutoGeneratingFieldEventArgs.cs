// Stand-in for Telerik UI for WPF: a RadDataForm makes the field of a property; the handler may change it or put another in its place.
using System;

namespace Telerik.Windows.Controls.Data.DataForm
{
    public class AutoGeneratingFieldEventArgs : EventArgs
    {
        public string PropertyName { get; set; }

        public DataFormDataField DataField { get; set; }
    }
}
