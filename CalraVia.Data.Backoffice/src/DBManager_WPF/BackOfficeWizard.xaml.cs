using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.Wizard;
using System.Windows.Controls.Primitives;
using CalraVia.Data.Backoffice.LocLpz;
using System.Collections;
using System.Data;
using Telerik.Windows.Controls;

namespace CalraVia.Data.Backoffice.DBManager_WPF
{
    using System.Windows.Navigation;

#if false // repeat of stopDeviceWizard of startStopDevWizard.cs, which the build takes
    public delegate void stopDeviceWizard(bool doSave);
#endif

    /// <summary>
    /// Logica di interazione per BackOfficeWizard.xaml
    /// </summary>
    public partial class BackOfficeWizard : Page
    {
        public static int DUMMY_DEVICE = -1;

        private Page[] pages;
        private int _pageIdx;

        internal OldLpz oldLpz;

        public int PageIdx
        {
            get { return _pageIdx; }
        }

        private int pageIndexCatalog = 1;
        private int pageIndexFirmware = 2;
        private int pageIndexPackage = 3;
        private int pageIndexLanguage = 4;
        private int pageIndexFile = 5;
        private int pageIndexUnicodeSet = 6;
        private int pageIndexUnicodeRange = 7;
        public int DeviceId { get; set; }
        public int FirmwareLpzId { get; set; }
        public int UniSetLpzId { get; set; }
        public int PackageLpzId { get; set; }
        public MagratheaDBDataSet_noRel Db { get; set; }
        public bool? IsUpdating { get; set; }
        public bool IsDevice { get; set; }
        public bool IsNewDevice { get; set; }
        public bool IsImportLpz { get; set; }

        internal static bool AllItemsValid { get; set; }
        public bool AbortImportOldLpz { get; set; }

        public BackOfficeWizard(bool isDevice, bool isImportLpz)
            : this(DUMMY_DEVICE, 0, isDevice, isImportLpz)
        {
        }

        public BackOfficeWizard(bool isDevice)
            : this(DUMMY_DEVICE, 0, isDevice, false)
        {
        }

        public BackOfficeWizard()
            : this(DUMMY_DEVICE, 0, true, false)
        {
        }

        public BackOfficeWizard(int curr_id, int pageIdx)
            : this(curr_id, pageIdx, true, false)
        {
        }

        public BackOfficeWizard(int curr_id, int pageIdx, bool isDevice)
            : this(curr_id, pageIdx, isDevice, false)
        {
        }

        public BackOfficeWizard(int curr_id, int pageIdx, bool isDevice, bool isImportLpz)
        {
            InitializeComponent();
            this.DeviceId = -1;
            this.FirmwareLpzId = -1;
            this.UniSetLpzId = -1;
            this.PackageLpzId = -1;
            this.IsUpdating = false;
            this.IsDevice = isDevice;
            this.IsNewDevice = curr_id == DUMMY_DEVICE;
            this.IsImportLpz = isImportLpz;

            this.DeviceId = curr_id;
            this.Db = (MagratheaDBDataSet_noRel)this.FindResource("magratheaDBDataSet_noRel");
            this.Db.FillDb();

            Device passingDevice = null;
            if (isDevice)
            {
                this.pages = new Page[8];
                passingDevice = new Device(this);
                passingDevice.DeviceIdChangeEvent += new Device.DeviceIdChange(device_DeviceIdChangeEvent);
                this.pages[0] = passingDevice;
                this.pages[this.pageIndexCatalog] = new Catalog(this);
                Firmware passingFirmware = new Firmware(this);
                passingFirmware.FirmwareLpzIdChangeEvent += new Firmware.FirmwareLpzIdChange(firmware_FirmwareLpzIdChangeEvent);
                this.pages[this.pageIndexFirmware] = passingFirmware;
                this.pages[this.pageIndexPackage] = new Package(this);
                this.pages[this.pageIndexLanguage] = new Language(this);
                this.pages[this.pageIndexFile] = new File(this);
                this.pages[this.pageIndexUnicodeSet] = new UnicodeSet(this);
                this.pages[this.pageIndexUnicodeRange] = new UnicodeRange(this);
            }
            else
            {
                this.pages = new Page[2];
                pages[0] = new UnicodeSet(this);
                this.pages[1] = new UnicodeRange(this);
            }

            if (this.IsImportLpz)
            {
                this.oldLpz = new OldLpz(this.Db);
                bool result = oldLpz.LoadOldLpzFile();
                if (result == false)
                {
                    this.AbortImportOldLpz = true;
                }
                else
                {
                    MagratheaDBDataSet_noRel.DeviceRow existingDevice = null;
                    try
                    {
                        existingDevice = Db.GetDeviceTiedToCatCodes(oldLpz.oldLoc.GetCatalogCodes());
                    }
                    catch (Exception ex)
                    {
                        RadWindow.Alert(Log.CreateExceptionMessage(ex));
                        Log.log.LogException("[BackOfficeWizard][BackOfficeWizard]", ex);
                        this.AbortImportOldLpz = true;
                        return;
                    }

                    if (existingDevice != null && passingDevice != null)
                    {
                        passingDevice.RaiseIdChangeEvent(existingDevice.Id,true);
                        oldLpz.oldLoc.CatalogsInsertedToDb = true;
                    }
                    Log.log.Log("Loading old lpz file: " + this.oldLpz.LpzFileFullPath);
                }
            }

            this._pageIdx = pageIdx;
            SetAheadBackButtons();
            frameData.NavigationService.Navigating += new NavigatingCancelEventHandler(NavigationService_Navigating);
            frameData.NavigationService.Navigate(pages[this._pageIdx]);
        }

        private void firmware_FirmwareLpzIdChangeEvent(int firmwareId)
        {
            if (this.PackageLpzId > -1 && this.FirmwareLpzId > -1 && this.FirmwareLpzId != firmwareId)
            {
                this.Db.RemoveFirmPackAssociation(this.FirmwareLpzId, this.PackageLpzId);
            }

            this.FirmwareLpzId = firmwareId;

            if (this.PackageLpzId > -1 && this.FirmwareLpzId > -1)
            {
                this.Db.AddFirmPackAssociation(this.FirmwareLpzId, this.PackageLpzId);
            }
            return;
        }

        private void device_DeviceIdChangeEvent(int deviceId, bool updateDeviceFirmwarePage)
        {
            this.DeviceId = deviceId;

            for (int i = 0; i < this.pages.Length; i++)
            {
                if(this.pages[i] is Catalog)
                {
                    this.pages[i] = new Catalog(this);
                }
                else if (this.pages[i] is Device)
                {
                    if (updateDeviceFirmwarePage == false)
                        continue;

                    this.pages[i] = new Device(this);
                    (this.pages[i] as Device).DeviceIdChangeEvent += new Device.DeviceIdChange(device_DeviceIdChangeEvent);
                }
                else if (this.pages[i] is Firmware)
                {
                    if (updateDeviceFirmwarePage == true)
                    {
                        this.pages[i] = new Firmware(this);
                        (this.pages[i] as Firmware).FirmwareLpzIdChangeEvent += new Firmware.FirmwareLpzIdChange(firmware_FirmwareLpzIdChangeEvent);
                    }
                }
            }
            return;
        }

        private void radButtonNext_Click(object sender, RoutedEventArgs e)
        {
            if (this.IsUpdating == true)
            {
                RadWindow.Alert("Before going ahead,\naccept or cancel in memory pending modifications on current item.");
                return;
            }

            if (this._pageIdx < this.pages.Length - 1)
            {
                if (this.ValidateCurrentPage() == false)
                    return;

                this._pageIdx++;

                if (this.IsImportLpz)
                {
                    if (this._pageIdx == pageIndexCatalog)
                    {
                        try
                        {
                            Db.UpdateCatalogs(this.DeviceId, this.oldLpz.oldLoc);
                        }
                        catch (Exception ex)
                        {
                            RadWindow.Alert(Log.CreateExceptionMessage(ex));
                            Log.log.LogException("[BackOfficeWizard][radButtonNext_Click]", ex);
                        }
                        (this.pages[this._pageIdx] as Wizard.IWizardPage).MoveToFirst();
                    }
                    else if (this._pageIdx == this.pageIndexPackage)
                    {
                        int result = -1;
                        try
                        {
                            result = Db.UpdateUnicodeSets(this.DeviceId, this.oldLpz.oldLoc);
                        }
                        catch (Exception ex)
                        {
                            RadWindow.Alert(Log.CreateExceptionMessage(ex));
                            Log.log.LogException("[BackOfficeWizard][radButtonNext_Click]", ex);
                        }
                        if (result != -1)
                        {
                            this.UniSetLpzId = result;
                        }

                        result = -1;
                        try
                        {
                            result = Db.UpdatePackage(this.FirmwareLpzId, this.UniSetLpzId, this.oldLpz.oldLoc);
                        }
                        catch (Exception ex)
                        {
                            RadWindow.Alert(Log.CreateExceptionMessage(ex));
                            Log.log.LogException("[BackOfficeWizard][radButtonNext_Click]", ex);
                        }
                        if (result != -1)
                        {
                            this.PackageLpzId = result;
                            for (int i = 0; i < this.pages.Length; i++)
                            {
                                if (this.pages[i] is Package)
                                {
                                    this.pages[i] = new Package(this);
                                }
                                else if (this.pages[i] is File)
                                {
                                    this.pages[i] = new File(this);
                                }
                                else if (this.pages[i] is UnicodeSet)
                                {
                                    this.pages[i] = new UnicodeSet(this);
                                }
                                else if (this.pages[i] is UnicodeRange)
                                {
                                    this.pages[i] = new UnicodeRange(this);
                                }
                            }
                        }
                        (this.pages[this._pageIdx] as Wizard.IWizardPage).MoveToFirst();
                    }
                    else if (this._pageIdx == this.pageIndexLanguage)
                    {
                        try
                        {
                            Db.UpdateLanguages(this.PackageLpzId, this.oldLpz.oldLoc);
                            ((Language)this.pages[this._pageIdx]).LoadGridLangPackAssociated();
                        }
                        catch (Exception ex)
                        {
                            RadWindow.Alert(Log.CreateExceptionMessage(ex));
                            Log.log.LogException("[BackOfficeWizard][radButtonNext_Click]", ex);
                        }
                    }
                    else if (this._pageIdx == this.pageIndexFile)
                    {
                        try
                        {
                            Db.UpdateFiles(this.PackageLpzId, this.oldLpz.oldLoc);
                        }
                        catch (Exception ex)
                        {
                            RadWindow.Alert(Log.CreateExceptionMessage(ex));
                            Log.log.LogException("[BackOfficeWizard][radButtonNext_Click]", ex);
                        }
                        (this.pages[this._pageIdx] as Wizard.IWizardPage).MoveToFirst();
                    }
                }

                this.frameData.NavigationService.Navigate(this.pages[this._pageIdx]);
                SetAheadBackButtons();
            }
        }

        private bool ValidateCurrentPage()
        {
            AllItemsValid = true;
            if (this._pageIdx == pageIndexCatalog || this._pageIdx == pageIndexFirmware)
            {
                (this.pages[this._pageIdx] as Wizard.IWizardPage).ValidateAllItems();
            }

            if (!AllItemsValid)
                return false;

            return true;
        }

        private void radButtonBack_Click(object sender, RoutedEventArgs e)
        {
            if (this.IsUpdating == true)
            {
                RadWindow.Alert("Before going back,\naccept or cancel in memory pending modifications on current item.");
                return;
            }

            if (this._pageIdx > 0)
            {
                this._pageIdx--;
                this.frameData.NavigationService.GoBack();
                SetAheadBackButtons();
            }
        }

        private void SetAheadBackButtons()
        {
            this.radButtonBack.IsEnabled = true;
            this.radButtonNext.IsEnabled = true;

            if (this._pageIdx == 0)
            {
                this.radButtonBack.IsEnabled = false;
            }

            if (this._pageIdx == this.pages.Length - 1)
            {
                this.radButtonNext.IsEnabled = false;
            }
        }

        void NavigationService_Navigating(object sender, NavigatingCancelEventArgs e)
        {
            this.SetNavigationBarButtons(e.Content);
            (e.Content as Wizard.IWizardPage).PageAccess();

            if (this.IsDevice)
            {
                if (!this.IsNewDevice)
                    this.lblTitle.Content = "Modify device - " + (e.Content as Wizard.IWizardPage).GetTitle();
                else if (this.IsImportLpz)
                    this.lblTitle.Content = "Import old format lpz file - " + (e.Content as Wizard.IWizardPage).GetTitle();
                else
                    this.lblTitle.Content = "Add new device - " + (e.Content as Wizard.IWizardPage).GetTitle();
            }
            else
            {
                this.lblTitle.Content = "Manage unicode sets - " + (e.Content as Wizard.IWizardPage).GetTitle();
            }
        }

        private void SetNavigationBarButtons(object content)
        {
            if (content is UnicodeSet && !this.IsImportLpz)
            {
                this.radButtonUniSetHtml.Visibility = System.Windows.Visibility.Visible;
                this.radButtonUniSetClone.Visibility = System.Windows.Visibility.Visible;
            }
            else
            {
                this.radButtonUniSetHtml.Visibility = System.Windows.Visibility.Hidden;
                this.radButtonUniSetClone.Visibility = System.Windows.Visibility.Hidden;
            }

            if (this.IsImportLpz)
            {
                if (content is UnicodeRange)
                    this.radButtonSave.IsEnabled = true;
                else
                    this.radButtonSave.IsEnabled = false;
            }
        }
        #region buttons event handling
        public event stopDeviceWizard stopDeviceWizardEvent;
        private void radButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            Db.RejectChanges();
            if (this.stopDeviceWizardEvent != null)
                this.stopDeviceWizardEvent(false);
            return;
        }

        private void radButtonSave_Click(object sender, RoutedEventArgs e)
        {
            if (this.IsUpdating == true)
            {
                RadWindow.Alert("Before saving data to database,\naccept or cancel in memory pending modifications on current item.");
                return;
            }

            string extraFilesPath=string.Empty;
            if (this.IsImportLpz)
            {
                if (this.ValidateCurrentPage() == false)
                    return;

                extraFilesPath = this.oldLpz.MoveExtraFiles(this.FirmwareLpzId, this.PackageLpzId);
            }

            bool result = Db.UpdateDb(this.IsImportLpz);
            if (result)
            {
                string msgResult="Data correctly saved to database " + (this.IsImportLpz?"\nand extra files saved inside\n"+extraFilesPath:string.Empty);
                RadWindow.Alert(msgResult);

                if (this.stopDeviceWizardEvent != null)
                    this.stopDeviceWizardEvent(true);
            }
            else
                RadWindow.Alert("Unable to save data to database");

            return;
        }

        #endregion

        #region some useful methods

        public static void RefreshRadDataFormInterface(RadDataForm currPage)
        {
            if (currPage.CanMoveCurrentToNext)
            {
                currPage.MoveCurrentToNext();
                currPage.MoveCurrentToPrevious();
            }
            else if (currPage.CanMoveCurrentToPrevious)
            {
                currPage.MoveCurrentToPrevious();
                currPage.MoveCurrentToNext();
            }
            else if (currPage.CurrentIndex >= 0)
            {
                currPage.MoveCurrentToPrevious();
                currPage.MoveCurrentToNext();
            }
        }

        public static void MoveRadDataFormToFirst(RadDataForm currPage)
        {
            if (currPage.CanMoveCurrentToLast)
            {
                currPage.MoveCurrentToLast();
            }
            if (currPage.CanMoveCurrentToFirst)
            {
                currPage.MoveCurrentToFirst();
            }
        }

        public static void ValidateAllItems(RadDataForm currPage)
        {
            if (currPage.CanMoveCurrentToFirst)
            {
                currPage.MoveCurrentToFirst();
            }
            if (currPage.CurrentIndex >= 0)
            {
                currPage.ValidateItem();
            }

            if (AllItemsValid == false)
                return;

            while (currPage.CanMoveCurrentToNext)
            {
                currPage.MoveCurrentToNext();
                currPage.ValidateItem();
                if (AllItemsValid == false)
                    return;
            }

        }

        #region tentativo di aggiunta riga al form
        public static void TryAddNewRow(DataTable dbTable,DataRow newRow)
        {
            DataTable dbTableClone=dbTable.Clone();
            for (int i = 0; i < dbTable.Rows.Count; i++)
            {
                dbTableClone.ImportRow(dbTable.Rows[i]);
            }
            DataRow newRowClone=dbTableClone.NewRow();
            newRowClone.ItemArray = newRow.ItemArray;
            dbTableClone.Rows.Add(newRowClone);
        }
        #endregion

        private void radButtonUniSetHtml_Click(object sender, RoutedEventArgs e)
        {
            ((this.frameData.NavigationService.Content) as CalraVia.Data.Backoffice.Wizard.UnicodeSet).CreateHtmlFile();
        }

        private void radButtonUniSetClone_Click(object sender, RoutedEventArgs e)
        {
            ((this.frameData.NavigationService.Content) as CalraVia.Data.Backoffice.Wizard.UnicodeSet).Clone();
        }
        #region listboxfile handleling
        /// <summary>
        /// change Listbox selected index with the first row found in a list of row ids
        /// </summary>
        /// <param name="radDataFormFileId">Id of the item inside the radDataform of file</param>
        /// <param name="targetListBox">Target listbox</param>
        /// <param name="targetIdList">List of file ids</param>
        /// <returns></returns>
        internal static bool ChangeListBoxSelection(int radDataFormFileId, ListBox targetListBox, List<int[]> targetIdList)
        {
            if (targetIdList == null)
            {
                return false;
            }

            List<int> clear = new List<int>();
            foreach (int[] ids in targetIdList)
            {
                clear.Add(ids[0]);
            }

            return ChangeListBoxSelection(radDataFormFileId, targetListBox, clear);
        }

        internal static bool ChangeListBoxSelection(int radDataFormFileId, ListBox targetListBox, List<int> targetIdList)
        {
            if (targetIdList == null)
            {
                return false;
            }

            for (int _idxlbAvailFilesLpzFile = 0; _idxlbAvailFilesLpzFile < targetIdList.Count; _idxlbAvailFilesLpzFile++)
            {
                if (targetIdList[_idxlbAvailFilesLpzFile] == radDataFormFileId)
                {
                    targetListBox.SelectedIndex = _idxlbAvailFilesLpzFile;
                    return true;
                }
            }
            return false;
        }

        internal static List<int> GetListBoxSelIndexes(ListBox currListBox)
        {
            List<int> result = new List<int>();
            for (int _idxTmp = 0; _idxTmp < currListBox.SelectedItems.Count; _idxTmp++)
            {
                for (int _idxLb = 0; _idxLb < currListBox.Items.Count; _idxLb++)
                {
                    if (currListBox.Items[_idxLb] == currListBox.SelectedItems[_idxTmp])
                    {
                        result.Add(_idxLb);
                        break;
                    }
                }
            }
            return result;
        }
        #endregion

        /// <summary>
        /// Helper method from msdn to list visual child of dependency object
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="depObj"></param>
        /// <returns></returns>
        public static IEnumerable<T> FindVisualChildren<T>(DependencyObject depObj) where T : DependencyObject
        {
            if (depObj != null)
            {
                for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
                {
                    DependencyObject child = VisualTreeHelper.GetChild(depObj, i);
                    if (child != null && child is T)
                    {
                        yield return (T)child;
                    }

                    foreach (T childOfChild in FindVisualChildren<T>(child))
                    {
                        yield return childOfChild;
                    }
                }
            }
        }
        #endregion
    }
}
