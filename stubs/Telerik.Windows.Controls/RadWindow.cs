// Stand-in for Telerik UI for WPF: the window class, used here for its message boxes: Alert shows a message, Confirm asks
// OK or Cancel and hands the answer to its closed handler.
using System;
using System.Windows;

namespace Telerik.Windows.Controls
{
    public class RadWindow : Window
    {
        public static void Alert(object content)
        {
            MessageBox.Show(Convert.ToString(content));
        }

        public static void Confirm(object content, EventHandler<WindowClosedEventArgs> closed)
        {
            bool ok = MessageBox.Show(Convert.ToString(content), string.Empty, MessageBoxButton.OKCancel) == MessageBoxResult.OK;
            if (closed != null)
                closed(null, new WindowClosedEventArgs { DialogResult = ok });
        }
    }
}
