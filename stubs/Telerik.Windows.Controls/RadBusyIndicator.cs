// Stand-in for Telerik UI for WPF: a host of content that shows it busy: while IsBusy its content is disabled.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadBusyIndicator : ContentControl
    {
        private bool _isBusy;

        public bool IsBusy
        {
            get { return _isBusy; }
            set { _isBusy = value; IsEnabled = !value; }
        }
    }
}
