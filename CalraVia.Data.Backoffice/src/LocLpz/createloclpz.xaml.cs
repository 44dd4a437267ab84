/*
 * Exports a package picked in a grid to an .lpz file or an .xml loc file whose path comes from a
 * file dialog. On load the page takes the shared dataset from its resources and fills it, so every
 * later handler works on the filled `_db`. Both export buttons first call getSelPackageId; a
 * result of -1 means no row is selected, and nothing else happens. Otherwise the dataset, package
 * id and chosen path go to Lpz or Loc, and the outcome is shown in a RadWindow alert. The exit
 * button raises stopCreateLpzEvent so the host can end the wizard.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using CalraVia.Data.Backoffice.Database;
using Microsoft.Win32;
using Telerik.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace CalraVia.Data.Backoffice.LocLpz
{
    /// <summary>
    /// Interaction logic for CreateLocLpz.xaml
    /// </summary>
    public partial class CreateLocLpz : Page
    {
        #region delegates

        /// <summary>
        /// Signature of the parameterless notification raised when the user leaves this page.
        /// </summary>
        public delegate void stopCreateLpz();

        #endregion

        #region vars

        /// <summary>
        /// Stays null until Page_Loaded, so the button handlers depend on the page having loaded
        /// first.
        /// </summary>
        private MagratheaDBDataSet_noRel _db;

        #endregion

        #region event

        public event stopCreateLpz stopCreateLpzEvent;

        #endregion

        public CreateLocLpz()
        {
            InitializeComponent();
        }

        private void initDB()
        {
            _db.FillDb();
           
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // The key must exist in the page or application resources, or FindResource throws.
            _db = (MagratheaDBDataSet_noRel)FindResource("magratheaDBDataSet_noRel");
            initDB();
        }


        private void radButtonCreateLpz_Click(object sender, RoutedEventArgs e)
        {
            // check if package available
            int                     pid = getSelPackageId();
            OpenFileDialog          MyDialog;
            bool?                   result;
            Lpz                     myLpz;
            bool                    bExport;

            // package is selected
            if (pid != -1)
            {
                // open dialog file
                MyDialog                    = new OpenFileDialog();
                // Turned off so the user can type the name of an output file that does not exist
                // yet.
                MyDialog.CheckFileExists    = false;
                MyDialog.DefaultExt         = ".lpz";
                MyDialog.Filter             = "Lpz file (.lpz)|*.lpz|All files|*.*";

                result                      = MyDialog.ShowDialog();

                // check if selected file
                if (result == true)
                {
                    string fileName = MyDialog.FileName;
                    myLpz           = new Lpz(_db, pid, fileName);
                    // The returned flag selects which of the two alerts follows; for example,
                    // false gives "Unable to create lpz file (path).".
                    bExport         = myLpz.CreateLpz();

                    // alert that lpz file correctly created
                    if (bExport)
                        RadWindow.Alert("Lpz file ("+fileName+") correctly created.");   
                    else
                        RadWindow.Alert("Unable to create lpz file ("+fileName+").");   
                }
            }
        }

        private void radButtonCreateLoc_Click(object sender, RoutedEventArgs e)
        {
            // check if package available
            int             pid = getSelPackageId();
            string          fileName = string.Empty;

            // package is selected
            if (pid != -1)
            {
                // Any exception from the dialog or from Loc is shown, logged and followed by a
                // failure alert; fileName stays empty if the failure comes before a file is
                // chosen.
                try
                {
                    // Configure open file dialog box
                    OpenFileDialog MyDialog = new OpenFileDialog();
                    MyDialog.CheckFileExists = false;
                    MyDialog.DefaultExt = ".xml";
                    MyDialog.Filter = "Loc file (.xml)|*.xml|All files|*.*";

                    // Show open file dialog box
                    Nullable<bool> result = MyDialog.ShowDialog();

                    // Process file dialog box results
                    if (result == true)
                    {
                        fileName = MyDialog.FileName;
                        Loc myLoc = new Loc(_db, pid, fileName);
                        // Unlike the lpz path, success is taken as no exception being thrown,
                        // since no result is checked.
                        myLoc.CreateLoc();

                        // alert that loc file correctly created
                        RadWindow.Alert("Loc file (" + fileName + ") correctly created.");
                    }
                }
                catch (Exception ex)
                {
                    string exceptionString = ex.Message;
                    RadWindow.Alert(exceptionString);
                    DBManager_WPF.Log.log.LogException("[CreateLocLpz][radButtonCreateLoc_Click]", ex);
                    RadWindow.Alert("Unable to create loc file " + fileName);
                }
            }

        }

        /// <summary>
        /// Reads the package Id from the row behind the first selected grid cell; for example, a
        /// selected row whose Id is 7 gives "7", which is converted to 7.
        /// </summary>
        private int getSelPackageId()
        {
            // -1 is the sentinel both export handlers test for to mean that no package is
            // selected.
            int pid = -1;

            // get selected package cell
            if (radGridViewPackages.SelectedItem == null)
            {
                // The alert is raised here, so callers only check for -1 and show nothing more.
                RadWindow.Alert("Please, select a package.");
                return pid;
            }

            // get package id
            pid = Convert.ToInt32((((System.Data.DataRowView)(radGridViewPackages.SelectedCells[0].Item)).Row)[_db.Package.IdColumn.ColumnName].ToString());
                
            return (pid);
        }


        private void radButtonExit_Click(object sender, RoutedEventArgs e)
        {
            // stop  wizard
            stopCreateLpzEvent();
        }
    }
}
