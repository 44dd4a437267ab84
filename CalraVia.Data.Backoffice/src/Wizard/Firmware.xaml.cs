namespace CalraVia.Data.Backoffice.Wizard
{
    using CalraVia.Data.Backoffice.Database;
    using CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRelTableAdapters;
    using CalraVia.Data.Backoffice.DBManager_WPF;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Text;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.Data.DataForm;

/// <summary>
    /// Interaction logic for Firmware.xaml
    /// </summary>
    public partial class Firmware : Page, IWizardPage
    {
        #region Inizialization Fields

        /// <summary>
        /// Reference to current wizard caller.
        /// </summary>
        private BackOfficeWizard _caller;
        #endregion

        /// <summary>
        /// Handles user event for choosing current firmware
        /// for Imported package.
        /// </summary>
        public event FirmwareLpzIdChange FirmwareLpzIdChangeEvent;

        /// <summary>
        /// Gets the localization levels that can be chosen
        /// for a firmware.
        /// </summary>
        internal static List<Localization> GetLocalizations()
        {
            List<Localization> lstLoc = new List<Localization>();
            lstLoc.Add(new Localization() { Name = "L1" });
            lstLoc.Add(new Localization() { Name = "L2" });
            return lstLoc;
        }

        #region Inizialization Methods
        private string msgExitEditing = "Before selecting a firmware inside listboxes,\naccept or cancel in memory pending modifications on current firmare.";

        /// <summary>
        /// Identifier for firmware being deleted.
        /// </summary>
        private int firmIdDeleting = -1;

        /// <summary>
        /// Gets or sets the key availables.
        /// </summary>
        /// <value>
        /// The key availables.
        /// </value>
        private List<int> keyAvailables;

        /// <summary>
        /// Gets or sets the key associated.
        /// </summary>
        /// <value>
        /// The key associated.
        /// </value>
        private List<int> keyAssociated ;

        /// <summary>
        /// Initializes a new instance of the <see cref="Firmware"/> class.
        /// </summary>
        /// <param name="caller">The caller.</param>
        public Firmware(BackOfficeWizard caller)
        {
            this._caller = caller;
            this.Resources.Add("magratheaDBDataSet_noRel", caller.Db);
            InitializeComponent();
            InitViews();

            if (_caller.IsImportLpz)
            {
                // Workaround to removing list boxes for firmware
                // association.
                this.containerGrid.RowDefinitions[0].Height = new GridLength(0);
                // Modifying header of data form for adding new firmware
                // to be imported.
                this.firmwareDataForm.Header =  "Firmwares tied to current device:";
            }
            else
            {
                LoadListBoxAvailables();

                if (_caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE)
                {
                    LoadListBoxAssociated();
                }
            }
        }

        /// <summary>
        /// Inits the views.
        /// </summary>
        private void InitViews()
        {
            System.Windows.Data.CollectionViewSource firmwareViewSource = ((System.Windows.Data.CollectionViewSource)(this.FindResource("firmwareViewSource")));
            BindingListCollectionView blcView = (BindingListCollectionView)CollectionViewSource.GetDefaultView(_caller.Db.Firmware);

            if (!_caller.IsImportLpz)
            {
                blcView.SortDescriptions.Add(new System.ComponentModel.SortDescription(_caller.Db.Firmware.IdColumn.ColumnName,
                    System.ComponentModel.ListSortDirection.Ascending));
            }
            else
            {
                if (_caller.IsImportLpz && _caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE)
                { 

                    // Show only records tied to current device or added in current wizard execution.
                    int nextValueOnDb = _caller.Db.GetNextTableId(_caller.Db.Firmware.TableName);
                   
                    MagratheaDBDataSet_noRel.FirmwareRow[] lstFirmwareRows = _caller.Db.GetFirmwareTiedToDevice(_caller.DeviceId);
                    StringBuilder sb = new StringBuilder();
                    if (lstFirmwareRows != null)
                    {
                        foreach (var firmRow in lstFirmwareRows)
                        {
                            if (sb.ToString() != string.Empty)
                                sb.Append(",");
                            sb.Append(firmRow.Id.ToString());
                        }
                    }
                    string customFilter = string.Empty;
                    if (sb.ToString() != string.Empty)
                        customFilter = _caller.Db.Firmware.IdColumn.ColumnName + " in ( " + sb.ToString() + " ) or ";
                    blcView.CustomFilter = customFilter + _caller.Db.Firmware.IdColumn.ColumnName + " >= " + nextValueOnDb.ToString();
                }
            }
        }

        /// <summary>
        /// Gets the name of the visible.
        /// </summary>
        /// <param name="firmwareRow">The firmware row.</param>
        /// <returns></returns>
        internal static string GetVisibleName(MagratheaDBDataSet_noRel.FirmwareRow firmwareRow)
        {
            return firmwareRow.Version.ToString() + " " +
                   firmwareRow.Release.ToString() + " " +
                   firmwareRow.Build.ToString();
        }

        /// <summary>
        /// Loads the list boxes.
        /// </summary>
        private void LoadListBoxes()
        {
            if (!_caller.IsImportLpz)
            {
                LoadListBoxAvailables();
                LoadListBoxAssociated();
            }
        }

        /// <summary>
        /// Loads the list box availables.
        /// </summary>
        private void LoadListBoxAvailables()
        {
            listBoxAvailable.Items.Clear();

            keyAvailables = new List<int>();
            MagratheaDBDataSet_noRel.FirmwareRow[] lstFirmwareRow = _caller.Db.GetFirmwareFreeFromDevice(_caller.DeviceId);
            if (lstFirmwareRow != null)
            {
                for (int i = 0; i < lstFirmwareRow.Length; i++)
                {
                    listBoxAvailable.Items.Add(GetVisibleName(lstFirmwareRow[i]));
                    keyAvailables.Add(lstFirmwareRow[i].Id);
                }
            }
        }

        /// <summary>
        /// Loads the list box associated.
        /// </summary>
        private void LoadListBoxAssociated()
        {
            listBoxAssociated.Items.Clear();

            keyAssociated = new List<int>();
            MagratheaDBDataSet_noRel.FirmwareRow[] lstFirmwareRow = _caller.Db.GetFirmwareTiedToDevice(_caller.DeviceId);
            if (lstFirmwareRow != null)
            {
                for (int i = 0; i < lstFirmwareRow.Length; i++)
                {
                    listBoxAssociated.Items.Add(GetVisibleName(lstFirmwareRow[i]));
                    keyAssociated.Add(lstFirmwareRow[i].Id);
                }
            }
        }
        #endregion

        #region Custom Methods
        /// <summary>
        /// Removes the association.
        /// </summary>
        private void RemoveAssociation()
        {
            if (this.listBoxAssociated.SelectedItems.Count == this.listBoxAssociated.Items.Count &&
                this.listBoxAssociated.Items.Count > 0)
            {
                RadWindow.Alert("At least an association has to be active for each device.");
            }
            else
            {
                if (listBoxAssociated.SelectedValue != null)
                {
                    List<int> selIntIndexes = BackOfficeWizard.GetListBoxSelIndexes(this.listBoxAssociated);
                    foreach (int selectedIndex in selIntIndexes)
                    {
                        int firmId = keyAssociated[selectedIndex];
                        _caller.Db.RemoveDevFirmAssociation(_caller.DeviceId, firmId);
                    }
                    LoadListBoxes();
                }
            }
        }

        /// <summary>
        /// Adds the association.
        /// </summary>
        private void AddAssociation()
        {
            if (listBoxAvailable.SelectedValue != null)
            {
                List<int> selIntIndexes = BackOfficeWizard.GetListBoxSelIndexes(this.listBoxAvailable);
                foreach (int selectedIndex in selIntIndexes)
                {
                    int firmId = keyAvailables[selectedIndex];
                    _caller.Db.AddDevFirmAssociation(_caller.DeviceId, firmId);
                }
                LoadListBoxes();
            }
        }
        #endregion

        #region Event handlers
        /// <summary>
        /// Handles the SelectionChanged event of the listBoxAvailable control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="SelectionChangedEventArgs"/> instance containing the event data.</param>
        private void listBoxAvailable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAvailable.SelectedIndex > -1)
            {
                if (_caller.IsUpdating != null)
                {
                    if (!_caller.IsUpdating.Value)
                    {
                        int listBoxSelFirmId = keyAvailables[listBoxAvailable.SelectedIndex];
                        ChangeRadDataFormSelection(listBoxSelFirmId);
                    }
                    else
                    {
                        RadWindow.Alert(msgExitEditing);
                        listBoxAvailable.SelectedIndex = -1;
                    }
                }
            }
        }

        /// <summary>
        /// Handles the SelectionChanged event of the listBoxAssociated control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="SelectionChangedEventArgs"/> instance containing the event data.</param>
        private void listBoxAssociated_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAssociated.SelectedIndex > -1)
            {
                if (_caller.IsUpdating != null)
                {
                    if (!_caller.IsUpdating.Value)
                    {
                        int listBoxSelFirmId = keyAssociated[listBoxAssociated.SelectedIndex];
                        ChangeRadDataFormSelection(listBoxSelFirmId);
                    }
                    else
                    {
                        RadWindow.Alert(msgExitEditing);
                        listBoxAssociated.SelectedIndex = -1;
                    }
                }
            }
        }

        /// <summary>
        /// Handles the GotFocus event of the listBoxAssociated control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void listBoxAssociated_GotFocus(object sender, RoutedEventArgs e)
        {
            listBoxAvailable.SelectedIndex = -1;
        }

        /// <summary>
        /// Handles the GotFocus event of the listBoxAvailable control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void listBoxAvailable_GotFocus(object sender, RoutedEventArgs e)
        {
            listBoxAssociated.SelectedIndex = -1;
        }

        /// <summary>
        /// Handles the Click event of the btnRemove control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void btnRemove_Click(object sender, RoutedEventArgs e)
        {
            RemoveAssociation();
        }
        
        /// <summary>
        /// Handles the Click event of the btnAdd control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            AddAssociation();
        }

        /// <summary>
        /// Changes the selection of the associated radDataForm
        /// to the current firmware item into firmwareDataForm RadDataForm.
        /// </summary>
        /// <param name="listBoxSelFirmId">The key value getting from listbox field.</param>
        private void ChangeRadDataFormSelection(int listBoxSelFirmId)
        {
            firmwareDataForm.MoveCurrentToFirst();
            MagratheaDBDataSet_noRel.FirmwareRow dataFormFirmRow = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
            while (dataFormFirmRow.Id != listBoxSelFirmId && firmwareDataForm.CanMoveCurrentToNext)
            {
                firmwareDataForm.MoveCurrentToNext();
                dataFormFirmRow = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
            }
        }
        #endregion

        private void firmwareDataForm_AutoGeneratingField(object sender, Telerik.Windows.Controls.Data.DataForm.AutoGeneratingFieldEventArgs e)
        {
            MagratheaDBDataSet_noRel.FirmwareRow firmwareRow = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
            if (e.PropertyName == "Id")
            {
                if (firmwareRow.RowState == System.Data.DataRowState.Detached)
                {
                    e.DataField.IsEnabled = true;
                    // Generating new primary key value for the new record.
                    firmwareRow.Id = _caller.Db.GetNextTableId(_caller.Db.Firmware.TableName);
                }
                else
                {
                    e.DataField.IsEnabled = false;
                }

                if (_caller.FirmwareLpzId > -1 && _caller.FirmwareLpzId == firmwareRow.Id)
                {
                    CheckBox chkChooseCurrent = GetChooseCurrentCheckBox();
                    chkChooseCurrent.IsChecked = true;
                }
                else
                {
                    CheckBox chkChooseCurrent = GetChooseCurrentCheckBox();
                    chkChooseCurrent.IsChecked = false;
                }
            }
                
            if (e.PropertyName == "LocalizationLevel")
            {
                e.DataField = new DataFormComboBoxField
                {
                    DataMemberBinding = new Binding("LocalizationLevel") { Mode = BindingMode.TwoWay },
                    ItemsSource = GetLocalizations(),
                    DisplayMemberPath = "Name",
                    SelectedValuePath = "Code"
                };
                e.DataField.Label = "Localization Level";
            }
        }

        private void firmwareDataForm_ValidatingItem(object sender, System.ComponentModel.CancelEventArgs e)
        {
            MagratheaDBDataSet_noRel.FirmwareRow firmwareRow = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
            try
            {
                if (firmwareRow.RowState == System.Data.DataRowState.Detached)
                {
                    BackOfficeWizard.TryAddNewRow(_caller.Db.Firmware, firmwareRow);
                }
                string errorMessage = _caller.Db.ValidateFirmware(firmwareRow);
                if(!string.IsNullOrEmpty(errorMessage))
                {
                    throw new Exception(errorMessage);
                }
            }
            catch (Exception ex)
            {
                RadWindow.Alert(ex.Message);
                DBManager_WPF.Log.log.LogException("[Firmware][firmwareDataForm_ValidatingItem]", ex);
                e.Cancel = true;
            }
        }

        private void firmwareDataForm_EditEnded(object sender, Telerik.Windows.Controls.Data.DataForm.EditEndedEventArgs e)
        {
            firmwareDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Add | DataFormCommandButtonsVisibility.Commit | DataFormCommandButtonsVisibility.Delete |
                DataFormCommandButtonsVisibility.Edit | DataFormCommandButtonsVisibility.Navigation | DataFormCommandButtonsVisibility.Cancel;
            _caller.IsUpdating = false;
            if (e.EditAction == Telerik.Windows.Controls.Data.DataForm.EditAction.Cancel)
            {
                BackOfficeWizard.RefreshRadDataFormInterface(firmwareDataForm);
            }
            else
            {
                if (_caller.IsImportLpz)
                {
                    MagratheaDBDataSet_noRel.FirmwareRow firmwareRow = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
                    if (_caller.Db.GetDevFirmwareAssociation(_caller.DeviceId, firmwareRow.Id) == null)
                    {
                        _caller.Db.AddDevFirmAssociation(_caller.DeviceId, firmwareRow.Id);
                    }
                }
                else
                {
                    LoadListBoxes();
                }
            }
        }

        private void firmwareDataForm_DeletedItem(object sender, Telerik.Windows.Controls.Data.DataForm.ItemDeletedEventArgs e)
        {
            _caller.IsUpdating = false;
            _caller.Db.DeleteDevFirmByFirm(firmIdDeleting);
            _caller.Db.DeleteFirmPackByFirm(firmIdDeleting);
            LoadListBoxes();
        }

        private void firmwareDataForm_BeginningEdit(object sender, System.ComponentModel.CancelEventArgs e)
        {
            firmwareDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Add | DataFormCommandButtonsVisibility.Delete | DataFormCommandButtonsVisibility.Edit |
                DataFormCommandButtonsVisibility.Commit | DataFormCommandButtonsVisibility.Cancel;
            _caller.IsUpdating = true;
        }

        private void firmwareDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e)
        {
            _caller.IsUpdating = true;
        }

        private void firmwareDataForm_DeletingItem(object sender, System.ComponentModel.CancelEventArgs e)
        {
            MagratheaDBDataSet_noRel.FirmwareRow firmRow = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
            firmIdDeleting = firmRow.Id;
            _caller.IsUpdating = true;
        }

        private void firmwareDataForm_CurrentItemChanged(object sender, EventArgs e)
        {
            if (firmwareDataForm.CurrentItem == null)
                return;
            MagratheaDBDataSet_noRel.FirmwareRow firmwareRow = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
            if (firmwareRow.RowState != System.Data.DataRowState.Detached)
            {
                bool? isUpdating = _caller.IsUpdating;
                _caller.IsUpdating = null;
                int firmwareKey = firmwareRow.Id;

                bool lbSelChanged = BackOfficeWizard.ChangeListBoxSelection(firmwareKey, listBoxAvailable, keyAvailables);
                if (!lbSelChanged)
                {
                    listBoxAvailable.SelectedIndex = -1;
                    BackOfficeWizard.ChangeListBoxSelection(firmwareKey, listBoxAssociated, keyAssociated);
                }
                else
                {
                    listBoxAssociated.SelectedIndex = -1;
                }

                _caller.IsUpdating = isUpdating;

            }
        }

        private void firmwareDataForm_Loaded(object sender, RoutedEventArgs e)
        {
            if (!_caller.IsImportLpz)
            {
                RadButton chooseCurrentButton = GetChooseCurrentBtn();
                chooseCurrentButton.Visibility = System.Windows.Visibility.Hidden;
            }
        }
        #region IWizardPage Members

        /// <summary>
        /// Pages the access.
        /// </summary>
        public void PageAccess()
        {
            LoadListBoxes();
        }

        /// <summary>
        /// Gets the title.
        /// </summary>
        /// <returns></returns>
        public string GetTitle()
        {
            return ("Firmware");
        }

        /// <summary>
        /// Moves to first.
        /// </summary>
        public void MoveToFirst()
        {
            BackOfficeWizard.MoveRadDataFormToFirst(this.firmwareDataForm);
        }

        /// <summary>
        /// Validates the wizard step before going on.
        /// </summary>
        public void ValidateAllItems()
        {
            BackOfficeWizard.ValidateAllItems(this.firmwareDataForm);

            if (!_caller.IsImportLpz && this.listBoxAssociated.Items.Count == 0)
            {
                RadWindow.Alert("At least an association has to be active for each device.");
                BackOfficeWizard.AllItemsValid = false;
            }
            if (_caller.IsImportLpz && _caller.FirmwareLpzId < 0)
            {
                RadWindow.Alert("Please, select the firmware tied to current imported package,\nusing toolbar checkbox.");
                BackOfficeWizard.AllItemsValid = false;
            }
        }
        #endregion
        
        /// <summary>
        /// Here is handled user event when choosing the firmware
        /// tied to current wizard package execution. In case of imported
        /// package the firmware chose by user must belong to package itself.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void chkChooseCurrent_Click(object sender, RoutedEventArgs e)
        {
            if (_caller.IsImportLpz)
            {
                if ((sender as CheckBox).IsChecked.Value)
                {
                    if (this.firmwareDataForm.CurrentItem == null)
                    {
                        (sender as CheckBox).IsChecked = false;
                        return;
                    }

                    MagratheaDBDataSet_noRel.FirmwareRow currentFirmware = ((DataRowView)this.firmwareDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.FirmwareRow;
                    this.FirmwareLpzIdChangeEvent(currentFirmware.Id);

                }
                else
                    this.FirmwareLpzIdChangeEvent(-1);
            }
        }

        private CheckBox GetChooseCurrentCheckBox()
        {
            IEnumerable<CheckBox> lstCheckBoxes
                = DBManager_WPF.BackOfficeWizard.FindVisualChildren<CheckBox>(this);
            foreach (var checkBox in lstCheckBoxes)
            {
                if (checkBox.Name == "chkChooseCurrent")
                    return checkBox;
            }
            return null;
        }

        private RadButton GetChooseCurrentBtn()
        {
            IEnumerable<RadButton> lstCheckBoxes
                = DBManager_WPF.BackOfficeWizard.FindVisualChildren<RadButton>(this);
            foreach (var chkBox in lstCheckBoxes)
            {
                if (chkBox.Name == "btnChooseCurrent")
                    return chkBox;
            }
            return null;
        }

        public delegate void FirmwareLpzIdChange(int firmwareId);
    
    }

    /// <summary>
    /// Utility class to bind to combo box
    /// in data form creation to choose level
    /// of localization for current firmware.
    /// </summary>
    public class Localization
    {
        public string Name { get; set; }
        public string Code
        {
            get { return this.Name.Replace("L", ""); }
        }
    }
}
