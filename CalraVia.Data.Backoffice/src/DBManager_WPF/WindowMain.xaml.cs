/*
 * Each menu handler builds a screen and puts it in frameMain, and the screens' events swap the
 * frame content as they finish. The device manager's start event opens a BackOfficeWizard. When
 * that wizard stops, it either reopens for the same device or returns to the device manager and
 * refreshes its grid. The unicode wizard can restart itself, while the export, import and unicode
 * screens clear the frame when they end.
 */
using System.Windows;
using System.Windows.Controls;
using CalraVia.Data.Backoffice.LocLpz;


namespace CalraVia.Data.Backoffice.DBManager_WPF
{
    /// <summary>
    /// Logica di interazione per WindowMain.xaml
    /// </summary>
    public partial class WindowMain : UserControl
    {
        /// <summary>
        /// Set only in menuManageDevice_Click and kept so wiz_stopDeviceWizardEvent can switch back
        /// to it.
        /// </summary>
        ManageDevice mngDevice;
        /// <summary>
        /// Holds the wizard currently shown by the device or unicode flows, and is replaced on each
        /// restart.
        /// </summary>
        BackOfficeWizard wiz;

        public WindowMain()
        {
            InitializeComponent();          
        }

        private void menuManageDevice_Click(object sender, RoutedEventArgs e)
        {
            mngDevice = new ManageDevice();
            mngDevice.startDeviceWizardEvent += new startDeviceWizard(mng_startDeviceWizardEvent);

            frameMain.Content = mngDevice;
                       
        }

        private void menuViewDevices_Click(object sender, RoutedEventArgs e)
        {
            DeviceList list = new DeviceList();
            frameMain.Content = list;
        }

        private void menuExport_Click(object sender, RoutedEventArgs e)
        {         
            CreateLocLpz exportLocLpz = new CreateLocLpz();
            exportLocLpz.stopCreateLpzEvent += new CreateLocLpz.stopCreateLpz(createLpz_stopCreateLpzEvent);  
            frameMain.Content = exportLocLpz;
        }

        private void menuManageUniCodes_Click(object sender, RoutedEventArgs e)
        {
            wiz = new BackOfficeWizard(false);
            wiz.stopDeviceWizardEvent += new stopDeviceWizard(wiz_stopUniSetWizardEvent);
            frameMain.Content = wiz;
        }

        private void menuLoadOldLpzFile_Click(object sender, RoutedEventArgs e)
        {
            BackOfficeWizard importWiz = new BackOfficeWizard(true,true);
            importWiz.stopDeviceWizardEvent += new stopDeviceWizard(wiz_stopImportOldLpzEvent);
            // If AbortImportOldLpz is already true once the wizard is constructed, the frame is
            // cleared instead of showing it.
            if (!importWiz.AbortImportOldLpz)
                frameMain.Content = importWiz;
            else
                frameMain.Content = null;
        }

        void mng_startDeviceWizardEvent(int deviceId, int pageId)
        {
            // A negative id such as -1 opens an empty wizard; any other id opens that device at
            // pageId.
            if (deviceId < 0) // New device
                wiz = new BackOfficeWizard();
            else // Existing device
                wiz = new BackOfficeWizard(deviceId, pageId); // Id, Page           
            
            wiz.stopDeviceWizardEvent += new stopDeviceWizard(wiz_stopDeviceWizardEvent);
            frameMain.Content = wiz;
        }

        void wiz_stopImportOldLpzEvent(bool restart)
        {
            frameMain.Content = null;
        }

        void wiz_stopDeviceWizardEvent(bool restart)
        {
            if (restart == true)
            {
                // Reads the id from the wizard still in the frame before it is replaced; the cast
                // relies on frameMain holding a BackOfficeWizard.
                int deviceId = (frameMain.Content as BackOfficeWizard).DeviceId;
                int pageIdx = (frameMain.Content as BackOfficeWizard).PageIdx;

                // The restarted wizard opens the same device at page 0.
                wiz = new BackOfficeWizard(deviceId, 0);
                wiz.stopDeviceWizardEvent += new stopDeviceWizard(wiz_stopDeviceWizardEvent);
                frameMain.Content = wiz;                
            }
            else
            {
                frameMain.Content = mngDevice;
                mngDevice.RefreshGrid();
            }            
        }

        void wiz_stopUniSetWizardEvent(bool restart)
        {
            if (restart == true)
            {
                // The new wizard subscribes to this same handler, so it can restart any number of
                // times.
                wiz = new BackOfficeWizard(false);
                wiz.stopDeviceWizardEvent += new stopDeviceWizard(wiz_stopUniSetWizardEvent);
                frameMain.Content = wiz;
            }
            else
            {              
                frameMain.Content = null;
            }    
        }

        void createLpz_stopCreateLpzEvent()
        {
            frameMain.Content = null;
        }
    }   
 }
