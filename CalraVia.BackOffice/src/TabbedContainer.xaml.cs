/*
 * Fills the back-office tab control with a database manager window and a modules viewer, and
 * raises CloseBackOffice when the close image is clicked.
 */
using CalraVia.Data.Backoffice.DBManager_WPF;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;

namespace CalraVia.BackOffice
{
    /// <summary>
    /// Logica di interazione per TabbedContainer.xaml
    /// </summary>
    public partial class TabbedContainer : UserControl
    {
        internal event System.EventHandler CloseBackOffice;
        public TabbedContainer()
        {
            InitializeComponent();
            RadTabItem radTab = new RadTabItem { Header = "Db/Lpz Manager" };
            radTab.Content = new WindowMain();
            // Assignment by index replaces tabs already declared in the XAML, so tabControl must
            // hold at least two items before this runs.
            tabControl.Items[0] = radTab;
            RadTabItem radTab2 = new RadTabItem { Header = "Modules viewer" };
            radTab2.Content = new CalraVia.BackOffice.DLLViewer.Viewer();
            tabControl.Items[1] = radTab2;
            close.Source = new System.Windows.Media.Imaging.BitmapImage(new System.Uri(@"/SDC;component/Resources/chiudi.png", System.UriKind.Relative));
            
        }
        private void close_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The mouse args are passed straight through; BackOfficeManager subscribes in its
            // constructor and relays them to the host.
            this.CloseBackOffice(sender, e);
        }
    }
}
