/*
 * Lets the user edit unicode range rows in a RadDataForm bound to the wizard's dataset, and tie
 * those ranges to a unicode set chosen in a combo box by moving them between an "available" list
 * box and an "associated" list box. The combo box and both list boxes each have a key list kept in
 * step with them, so a control index maps to a row Id. Picking an item in either list box moves
 * the form to that range, and moving the form selects the range in a list box. The caller's
 * three-state IsUpdating flag works as follows: true blocks list box navigation while an edit is
 * pending, and null stops selection handlers from firing back while this page changes a selection
 * itself. When _caller.IsImportLpz is set, the form shows only the ranges of the package's unicode
 * set.
 */
using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.DBManager_WPF;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.Data.DataForm;

namespace CalraVia.Data.Backoffice.Wizard
{
    /// <summary>
    /// Interaction logic for UnicodeRange.xaml
    /// </summary>
    public partial class UnicodeRange : Page , IWizardPage
    {
        /// <summary>
        /// The wizard that supplies the dataset (Db) and the mode flags, and that holds the
        /// IsUpdating flag this page writes as edits start and end.
        /// </summary>
        private BackOfficeWizard _caller;
        /// <summary>
        /// Id captured in DeletingItem before the form removes the row, so DeletedItem can clear
        /// that range's set associations; it stays -1 until the first delete.
        /// </summary>
        private int uniRangeIdDeleting = -1;
        /// <summary>
        /// True only while the CommitEdit started from the confirm dialog runs, so that the second
        /// ValidatingItem pass skips the multi-set confirmation.
        /// </summary>
        private bool modifyUniRangConfirmed = false;
        /// <summary>
        /// Index i of unicodeSetCombo.Items holds the set whose Id is keyUniSets[i]; both are
        /// rebuilt together.
        /// </summary>
        private List<int> keyUniSets;
        /// <summary>
        /// Parallel to listBoxAvailable.Items and rebuilt with it, so a list box index can be
        /// turned into a range Id.
        /// </summary>
        private List<int> keyAvailables;
        /// <summary>
        /// Parallel to listBoxAssociated.Items in the same way as keyAvailables.
        /// </summary>
        private List<int> keyAssociated;

        /// <summary>
        /// UnicodeRange constructor
        /// </summary>
        /// <param name="caller">Calling wizard</param>
        public UnicodeRange(BackOfficeWizard caller)
        {
            _caller = caller;
            // Added before InitializeComponent so markup that refers to this resource key can
            // resolve it while the XAML loads.
            this.Resources.Add("magratheaDBDataSet_noRel", caller.Db);

            InitializeComponent();
            InitViews();
            // The combo is filled unless the page is in device mode with DUMMY_DEVICE as the id;
            // in that case it stays empty, SelectedIndex stays -1 and the list box loaders return
            // early.
            if ((_caller.IsDevice && _caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE) || !_caller.IsDevice)
            {
                LoadComboBoxUnicodeSet();
            }
            if (!_caller.IsDevice) unicodeSetLbl.Text = "Current unicode set:";
            if (_caller.IsImportLpz)
            {
                // Zero height collapses the first two grid rows, so only the data form stays
                // visible in import mode.
                containerGrid.RowDefinitions[0].Height = new GridLength(0);
                containerGrid.RowDefinitions[1].Height = new GridLength(0);
                unicodeRangeDataForm.Header = "Unicode ranges tied to current package:";
            }
        }

        /// <summary>
        /// Initialize the filter or sort order of the unicode range view
        /// </summary>
        private void InitViews()
        {
            CollectionViewSource unicodeRangeViewSource = ((CollectionViewSource)(this.FindResource("unicodeRangeViewSource")));
            // This is the table's default view, so a filter or sort set here applies to whatever
            // binds to the UnicodeRange table through that view.
            BindingListCollectionView unicodeRangeView = (BindingListCollectionView)CollectionViewSource.GetDefaultView(_caller.Db.UnicodeRange);

            // Builds a filter over the ranges tied to the package's set; for ids 3 and 7 the text
            // is "<IdColumn> in ( 3,7 )". An empty set uses "is null" instead, because "in (  )"
            // would not be a valid expression.
            if (_caller.IsImportLpz && _caller.UniSetLpzId > 0)
            {
                MagratheaDBDataSet_noRel.UnicodeRangeRow[] uniRangeRow = _caller.Db.GetUnicodeRangesTiedToUnicodeSet(_caller.UniSetLpzId);
                StringBuilder strId = new StringBuilder();
                foreach (MagratheaDBDataSet_noRel.UnicodeRangeRow row in uniRangeRow)
                {
                    // A comma goes in only before the second and later ids, so "3,7" never gains a
                    // leading or trailing separator.
                    if (strId.ToString() != string.Empty) strId.Append(",");
                    strId.Append(row.Id.ToString());
                }
                unicodeRangeView.CustomFilter = strId.Length > 0
                    ? _caller.Db.UnicodeRange.IdColumn.ColumnName + " in ( " + strId.ToString() + " )"
                    : _caller.Db.UnicodeRange.IdColumn.ColumnName + " is null";
            }
            else
            {
                unicodeRangeView.SortDescriptions.Add(new SortDescription(_caller.Db.UnicodeRange.IdColumn.ColumnName, ListSortDirection.Ascending));
            }
        }

        /// <summary>
        /// Refills the combo and keyUniSets together. Device mode shows only the sets tied to
        /// _caller.DeviceId, and every other mode shows all rows of the UnicodeSet table. Setting
        /// SelectedIndex to 0 fires unicodeSetCombo_SelectionChanged, which reloads both list
        /// boxes.
        /// </summary>
        private void LoadComboBoxUnicodeSet()
        {
            unicodeSetCombo.Items.Clear();
            keyUniSets = new List<int>();
            MagratheaDBDataSet_noRel.UnicodeSetRow[] uniSetRows = null;
            if (_caller.IsDevice)
            {
                uniSetRows = (MagratheaDBDataSet_noRel.UnicodeSetRow[])_caller.Db.GetUnicodeSetsTiedToDevice(_caller.DeviceId);
            }
            else
            {
                uniSetRows = (MagratheaDBDataSet_noRel.UnicodeSetRow[])_caller.Db.UnicodeSet.Select();

            }
            if (uniSetRows != null)
            {
                for (int i = 0; i < uniSetRows.Length; i++)
                {
                    keyUniSets.Add(uniSetRows[i].Id);
                    unicodeSetCombo.Items.Add(UnicodeSet.GetVisibleName(uniSetRows[i]));
                }
                unicodeSetCombo.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Display text for a range: Min 32 and Max 126 give "32-126".
        /// </summary>
        internal static string GetVisibleName(MagratheaDBDataSet_noRel.UnicodeRangeRow uniRangeRow)
        {
            return uniRangeRow.Min.ToString() + "-" + uniRangeRow.Max.ToString();
        }
        /// <summary>
        /// Load List Box "Available" and "Associated"
        /// </summary>
        private void LoadListBoxes()
        {
            LoadListBoxAvailables();
            LoadListBoxAssociated();
        }
        /// <summary>
        /// Lists the ranges not tied to the selected set. With no set selected, the list and
        /// keyAvailables are left empty.
        /// </summary>
        private void LoadListBoxAvailables()
        {
            listBoxAvailable.Items.Clear();
            keyAvailables = new List<int>();
            if(unicodeSetCombo.SelectedIndex < 0)
            {
                return;
            }
            MagratheaDBDataSet_noRel.UnicodeRangeRow[] uniRangeRows = _caller.Db.GetUnicodeRangesFreeFromUnicodeSet(keyUniSets[unicodeSetCombo.SelectedIndex]);
            if (uniRangeRows != null)
            {
                for (int i = 0; i < uniRangeRows.Length; i++)
                {
                    listBoxAvailable.Items.Add(GetVisibleName(uniRangeRows[i]));
                    keyAvailables.Add(uniRangeRows[i].Id);
                }
            }
        }
        /// <summary>
        /// Lists the ranges tied to the selected set and rebuilds keyAssociated in the same order.
        /// </summary>
        private void LoadListBoxAssociated()
        {
            listBoxAssociated.Items.Clear();
            keyAssociated = new List<int>();
            if(unicodeSetCombo.SelectedIndex < 0)
            {
                return;
            }
            MagratheaDBDataSet_noRel.UnicodeRangeRow[] uniRangeRows = _caller.Db.GetUnicodeRangesTiedToUnicodeSet(keyUniSets[unicodeSetCombo.SelectedIndex]);
            if (uniRangeRows != null)
            {
                for (int i = 0; i < uniRangeRows.Length; i++)
                {
                    listBoxAssociated.Items.Add(GetVisibleName(uniRangeRows[i]));
                    keyAssociated.Add(uniRangeRows[i].Id);
                }
            }
        }

        /// <summary>
        /// Handles multi-selection: each selected index goes through keyAssociated to a range Id.
        /// The lists are reloaded only after the loop, so the indexes stay valid while the
        /// associations are removed.
        /// </summary>
        private void RemoveAssociation()
        {
            if (listBoxAssociated.SelectedValue != null)
            {
                if(unicodeSetCombo.SelectedIndex < 0)
                {
                    return;
                }
                List<int> sel = BackOfficeWizard.GetListBoxSelIndexes(listBoxAssociated);
                foreach (int indSel in sel)
                {
                    _caller.Db.RemoveUnicodeSetRangeAssociation(keyUniSets[unicodeSetCombo.SelectedIndex], keyAssociated[indSel]);
                }
                LoadListBoxes();
            }
        }

        /// <summary>
        /// Mirror of RemoveAssociation. Each selected available range is tied to the current set,
        /// and the lists are rebuilt once at the end.
        /// </summary>
        private void AddAssociation()
        {
            if (listBoxAvailable.SelectedIndex > -1)
            {
                if(unicodeSetCombo.SelectedIndex < 0)
                {
                    return;
                }
                List<int> sel = BackOfficeWizard.GetListBoxSelIndexes(listBoxAvailable) ;
                foreach (int indSel in sel)
                {
                    _caller.Db.AddUniSetUniRangeAssociation(keyUniSets[unicodeSetCombo.SelectedIndex], keyAvailables[indSel]);
                }
                LoadListBoxes();
            }
        }

        #region ListBoxAvailable UI Events
        /// <summary>
        /// A null IsUpdating means CurrentItemChanged is setting this selection itself, so the form
        /// is left alone. With an edit pending, the selection is cleared instead; that clearing
        /// fires this handler again with -1, which the first check ignores.
        /// </summary>
        private void listBoxAvailable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAvailable.SelectedIndex > -1)
            {
                if (_caller.IsUpdating == null) return;
                if (!_caller.IsUpdating.Value)
                {
                    int listBoxSelUniRangeId = keyAvailables[listBoxAvailable.SelectedIndex];
                    ChangeRadDataFormSelection(listBoxSelUniRangeId);
                }
                else
                {
                    RadWindow.Alert("Before selecting an unicode range inside listboxes,\naccept or cancel in memory pending modifications on current unicode range.");
                    listBoxAvailable.SelectedIndex = -1;
                }
            }
        }
        #endregion //ListBoxAvailable UI Events

        #region ListBoxAssociated UI Events
        /// <summary>
        /// Same rules as the available list, resolving the range Id through keyAssociated.
        /// </summary>
        private void listBoxAssociated_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAssociated.SelectedIndex > -1)
            {
                if (_caller.IsUpdating == null) return;
                if (!_caller.IsUpdating.Value)
                {
                    int listBoxSelUniRangeId = keyAssociated[listBoxAssociated.SelectedIndex];
                    ChangeRadDataFormSelection(listBoxSelUniRangeId);
                }
                else
                {
                    RadWindow.Alert("Before selecting an unicode range inside listboxes,\naccept or cancel in memory pending modifications on current unicode range.");
                    listBoxAssociated.SelectedIndex = -1;
                }
            }
        }
        #endregion //ListBoxAssociated UI Events

        #region ListBoxes Got focus event
        /// <summary>
        /// Clears the other list so only one list box shows a selection at a time.
        /// </summary>
        private void listBoxAssociated_GotFocus(object sender, System.Windows.RoutedEventArgs e)
        {
            listBoxAvailable.SelectedIndex = -1;
        }

        private void listBoxAvailable_GotFocus(object sender, System.Windows.RoutedEventArgs e)
        {
            listBoxAssociated.SelectedIndex = -1;
        }
        #endregion //ListBoxes Got focus event

        #region Remove/Add Association Button Events
        private void btnRemove_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            RemoveAssociation();
        }

        private void btnAdd_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            AddAssociation();
        }
        #endregion //Remove/Add Association Button Events

        /// <summary>
        /// Move Rad Data Form to selectedId according to listbox id
        /// </summary>
        /// <param name="listBoxSelUniRangeId"></param>
        private void ChangeRadDataFormSelection(int listBoxSelUniRangeId)
        {
            // Linear scan from the first item. If no row in the form's view has the Id, the form
            // is left on the last item.
            unicodeRangeDataForm.MoveCurrentToFirst();
            MagratheaDBDataSet_noRel.UnicodeRangeRow unicodeRangeRow = ((DataRowView)unicodeRangeDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.UnicodeRangeRow;
            if (unicodeRangeRow.Id != listBoxSelUniRangeId)
            {
                while (unicodeRangeDataForm.CanMoveCurrentToNext)
                {
                    unicodeRangeDataForm.MoveCurrentToNext();
                    unicodeRangeRow = ((DataRowView)unicodeRangeDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.UnicodeRangeRow;
                    if (unicodeRangeRow.Id == listBoxSelUniRangeId) break;
                }
            }
        }


        #region RadDataForm UI Events

        /// <summary>
        /// New (Detached) rows get an editable Id prefilled with the table's next id. Rows already
        /// in the table have the Id field disabled.
        /// </summary>
        private void unicodeRangeDataForm_AutoGeneratingField(object sender, Telerik.Windows.Controls.Data.DataForm.AutoGeneratingFieldEventArgs e)
        {
            MagratheaDBDataSet_noRel.UnicodeRangeRow unicodeRangeRow = ((DataRowView)unicodeRangeDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.UnicodeRangeRow;

            if (e.PropertyName == "Id")
            {
                if (unicodeRangeRow.RowState == DataRowState.Detached)
                {
                    e.DataField.IsEnabled = true;
                    unicodeRangeRow.Id = _caller.Db.GetNextTableId(_caller.Db.UnicodeRange.TableName);
                }
                else
                {
                    e.DataField.IsEnabled = false;
                }
            }
        }


        /// <summary>
        /// A new row is added to the table before validation runs. An existing row tied to more
        /// than one set needs confirmation first. ValidateUnicodeRange returns an error text or
        /// empty, and a non-empty text is thrown so the catch alerts, logs and cancels the commit.
        /// </summary>
        private void unicodeRangeDataForm_ValidatingItem(object sender, CancelEventArgs e)
        {
            MagratheaDBDataSet_noRel.UnicodeRangeRow unicodeRangeRow = ((DataRowView)unicodeRangeDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.UnicodeRangeRow;
            try
            {
                if (unicodeRangeRow.RowState == DataRowState.Detached)
                {
                    BackOfficeWizard.TryAddNewRow(_caller.Db.UnicodeRange, unicodeRangeRow);
                }
                else
                {
                    MagratheaDBDataSet_noRel.UnicodeSetRow[] rows = _caller.Db.GetUnicodeSetTiedToUnicodeRange(unicodeRangeRow.Id);
                    // For a range tied to two sets, the names are joined with three spaces inside
                    // the confirm message.
                    if (rows != null && rows.Count() > 1 && !modifyUniRangConfirmed)
                    {
                        StringBuilder strName = new StringBuilder();
                        foreach (MagratheaDBDataSet_noRel.UnicodeSetRow someRow in rows)
                        {
                            if (!string.IsNullOrEmpty(strName.ToString())) strName.Append("   ");
                            strName.Append(UnicodeSet.GetVisibleName(someRow));
                        }
                        RadWindow.Confirm("Current unicode range is tied to more than just one unicode set \n(" + strName.ToString() + "). \nAre you sure you want to continue modifing current unicode range?", OnConfirmModifyUniRangeClosed);
                        // The confirm dialog answers through its callback, so this commit is
                        // cancelled now and retried from OnConfirmModifyUniRangeClosed.
                        e.Cancel = true;
                        return;
                    }
                }
                string validCfg = _caller.Db.ValidateUnicodeRange(unicodeRangeRow);
                if (!string.IsNullOrEmpty(validCfg)) throw new Exception(validCfg);
            }
            catch (Exception ex)
            {
                RadWindow.Alert(ex.Message);
                Log.log.LogException("[UnicodeRange][unicodeRangeDataForm_ValidatingItem]", ex);
                e.Cancel = true;
            }
        }

        /// <summary>
        /// On a yes, the commit is run again with the flag set. The finally block resets the flag
        /// even if CommitEdit throws, so the next edit asks again.
        /// </summary>
        private void OnConfirmModifyUniRangeClosed(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult == true)
            {
                modifyUniRangConfirmed = true;
                try
                {
                    unicodeRangeDataForm.CommitEdit();
                }
                finally
                {
                    modifyUniRangConfirmed = false;
                }
            }
            else
            {
                RadWindow.Alert("Unicode range modification aborted by user.");
            }
        }


        /// <summary>
        /// Restores the Commit button hidden in BeginningEdit and ends the pending state. A cancel
        /// only refreshes the form; a commit reloads the lists, since a new row or changed Min/Max
        /// changes what they show.
        /// </summary>
        private void unicodeRangeDataForm_EditEnded(object sender, Telerik.Windows.Controls.Data.DataForm.EditEndedEventArgs e)
        {
            unicodeRangeDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.All;
            _caller.IsUpdating = false;
            if (e.EditAction == Telerik.Windows.Controls.Data.DataForm.EditAction.Cancel)
            {
                BackOfficeWizard.RefreshRadDataFormInterface(unicodeRangeDataForm);
            }
            else
            {
                LoadListBoxes();
            }
        }

        /// <summary>
        /// Removes every set association of the deleted range, using the Id saved in DeletingItem.
        /// </summary>
        private void unicodeRangeDataForm_DeletedItem(object sender, Telerik.Windows.Controls.Data.DataForm.ItemDeletedEventArgs e)
        {
            _caller.Db.DeleteUniSetUniRangeByUniRange(uniRangeIdDeleting);
            _caller.IsUpdating = false;
            LoadListBoxes();
        }

        /// <summary>
        /// Clears the Commit flag from the visible buttons while editing and sets IsUpdating so
        /// list box navigation is blocked until EditEnded.
        /// </summary>
        private void unicodeRangeDataForm_BeginningEdit(object sender, CancelEventArgs e)
        {
            unicodeRangeDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.All & ~DataFormCommandButtonsVisibility.Commit;
            _caller.IsUpdating = true;
        }

        /// <summary>
        /// Adding counts as a pending change, so list box selection is blocked until the edit ends.
        /// </summary>
        private void unicodeRangeDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e)
        {
            _caller.IsUpdating = true;
        }

        /// <summary>
        /// Saves the Id while the row is still the current item; DeletedItem later needs it.
        /// </summary>
        private void unicodeRangeDataForm_DeletingItem(object sender, CancelEventArgs e)
        {
            MagratheaDBDataSet_noRel.UnicodeRangeRow unicodeRangeRow = ((DataRowView)unicodeRangeDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.UnicodeRangeRow;
            uniRangeIdDeleting = unicodeRangeRow.Id;
            _caller.IsUpdating = true;
        }

        /// <summary>
        /// For rows already in the table, selects the range in the available list if it is there,
        /// otherwise in the associated list, and clears the other list. IsUpdating is set to null
        /// so the list box handlers triggered here return early, then it is restored. Detached new
        /// rows appear in neither list, so they are skipped.
        /// </summary>
        private void unicodeRangeDataForm_CurrentItemChanged(object sender, EventArgs e)
        {
            if (unicodeRangeDataForm.CurrentItem == null) return;
            MagratheaDBDataSet_noRel.UnicodeRangeRow unicodeRangeRow = ((DataRowView)unicodeRangeDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.UnicodeRangeRow;
            if (unicodeRangeRow.RowState != DataRowState.Detached)
            {
                bool? temp = _caller.IsUpdating;
                _caller.IsUpdating = null;
                int uniRangeId = unicodeRangeRow.Id;
                bool foundInAvailList = BackOfficeWizard.ChangeListBoxSelection(uniRangeId, listBoxAvailable, keyAvailables);

                if (!foundInAvailList)
                {
                    listBoxAvailable.SelectedIndex = -1;
                    BackOfficeWizard.ChangeListBoxSelection(uniRangeId, listBoxAssociated, keyAssociated);
                }
                else
                {
                    listBoxAssociated.SelectedIndex = -1;
                }
                _caller.IsUpdating = temp;
            }
        }

        /// <summary>
        /// Import mode leaves only the Commit button visible on the form.
        /// </summary>
        private void unicodeRangeDataForm_Loaded(object sender, RoutedEventArgs e)
        {
            if (_caller.IsImportLpz)
            {
                unicodeRangeDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Commit;
            }
        }

        #endregion //RadDataForm UI Events

        /// <summary>
        /// Each set change rebuilds both list boxes and their key lists for the newly selected set.
        /// </summary>
        private void unicodeSetCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            LoadListBoxes();
        }

        #region IWizardPage Members

        /// <summary>
        /// Refills the combo from the dataset; its SelectedIndex = 0 in turn reloads the list
        /// boxes.
        /// </summary>
        public void PageAccess()
        {
            LoadComboBoxUnicodeSet();
        }

        public string GetTitle()
        {
            return "Unicode range";
        }

        /// <summary>
        /// Delegates to the wizard helper that moves the form to its first item.
        /// </summary>
        public void MoveToFirst()
        {
            BackOfficeWizard.MoveRadDataFormToFirst(unicodeRangeDataForm);
        }

        /// <summary>
        /// Delegates validation of every form item to the wizard helper.
        /// </summary>
        public void ValidateAllItems()
        {
            BackOfficeWizard.ValidateAllItems(unicodeRangeDataForm);
        }

        #endregion
    }
}
