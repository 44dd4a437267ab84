/*
 * A wizard page for editing catalog rows and tying them to the wizard's current device. A Telerik
 * data form edits the rows of the shared data set. Two list boxes show the catalogs not tied and
 * tied to that device, and each keeps a parallel list of catalog Ids. A table of each catalog's
 * device at page load lets a removed association go back to its earlier device. The caller's
 * three-state IsUpdating flag is shared by the data form events and the list box handlers so that
 * neither changes the other's selection during an edit or during a programmatic sync. In LPZ
 * import mode the list boxes are hidden, the view is filtered to the current device, and committed
 * rows are tied to that device.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Collections;
using CalraVia.Data.Backoffice.DBManager_WPF;
using CatalogRow = CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow;
using DeviceRow = CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.DeviceRow;
using Telerik.Windows.Controls;
using System.Data;

namespace CalraVia.Data.Backoffice.Wizard
{
    public partial class Catalog : Page, IWizardPage 
    {
        #region Members
        
        /// <summary>
        /// Owning wizard that supplies the data set, the current device Id, the import mode and the
        /// shared IsUpdating flag.
        /// </summary>
        private BackOfficeWizard _caller;
        
        /// <summary>
        /// Catalog Ids in the same order as listBoxAvailable's items, so item index i stands for
        /// catalog keyAvailables[i]; rebuilt together with the items.
        /// </summary>
        private List<int> keyAvailables;
        
        /// <summary>
        /// Catalog Ids in the same order as listBoxAssociated's items; stays null until the
        /// associated list is first loaded, which the constructor skips for the dummy device.
        /// </summary>
        private List<int> keyAssociated;

        /// <summary>
        /// Maps catalog Id to the device it was tied to when the page was built, with the current
        /// device replaced by DUMMY_DEVICE; read when labelling available rows and when undoing an
        /// association.
        /// </summary>
        private Hashtable oldDeviceId;
        
        private readonly string msgExitEditing = "Before selecting a catalog inside listboxes,\naccept or cancel in memory pending modifications on current catalog.";
        #endregion


        #region Constructor

        public Catalog(BackOfficeWizard caller)
        {
            // Keep reference to caller to invoke methods later
            _caller = caller;

            // The data set is registered as a page resource before InitializeComponent, so markup
            // that refers to this key can find it while the page is built.
            this.Resources.Add("magratheaDBDataSet_noRel", _caller.Db);

            InitializeComponent();
            // Runs after InitializeComponent because InitViews looks up a resource declared in the
            // page markup.
            InitViews();

            // Must run before LoadListBoxAvailables, which reads oldDeviceId for every listed
            // catalog.
            LoadOldDeviceId();

            if (_caller.IsImportLpz)
            {
                // Import mode collapses the first grid row to zero height and leaves the list
                // boxes unloaded, so only the data form is in use.
                this.containerGrid.RowDefinitions[0].Height = new GridLength(0);
                this.catalogDataForm.Header = "Catalogs tied to current device:";
            }
            else
            {
                LoadListBoxAvailables();

                // DUMMY_DEVICE stands for no real device, so there are no tied catalogs to list.
                if (_caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE)
                {
                    LoadListBoxAssociated();
                } 
            }    
        }

        #endregion


        #region Initialization
        
        /// <summary>
        /// Configures the default view of the Catalog table that the data form uses. Each call adds
        /// another ascending Id sort outside import mode. In import mode with a real device it sets
        /// a row filter instead; for device 7 the filter reads "&lt;DeviceId column name&gt; = 7".
        /// Import mode with the dummy device gets neither a sort nor a filter.
        /// </summary>
        public void InitViews()
        {
            System.Windows.Data.CollectionViewSource catalogViewSource = ((System.Windows.Data.CollectionViewSource)(this.FindResource("catalogViewSource")));

            // Defining the visible catalog based on selected device
            System.Windows.Data.BindingListCollectionView view = (System.Windows.Data.BindingListCollectionView)System.Windows.Data.CollectionViewSource.GetDefaultView(_caller.Db.Catalog);

            // Sort by Id
            if (!_caller.IsImportLpz)
            {
                view.SortDescriptions.Add(new System.ComponentModel.SortDescription(_caller.Db.Catalog.IdColumn.ColumnName, System.ComponentModel.ListSortDirection.Ascending));
            }
            else if (_caller.IsImportLpz && _caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE)
            {
                view.CustomFilter = _caller.Db.Catalog.DeviceIdColumn.ColumnName + " = " + _caller.DeviceId.ToString();
            }
        }

        /// <summary>
        /// Snapshots every catalog's device. If the current device is 3, a catalog tied to 3 is
        /// stored as DUMMY_DEVICE and a catalog tied to 5 is stored as 5. Hashtable.Add throws if
        /// an Id appears twice.
        /// </summary>
        private void LoadOldDeviceId()
        {
            oldDeviceId = new Hashtable();

            foreach (CatalogRow c in _caller.Db.Catalog.Rows)
            {
                oldDeviceId.Add(c.Id, (c.DeviceId == _caller.DeviceId) ? BackOfficeWizard.DUMMY_DEVICE : c.DeviceId);
            }
        }

        #endregion


        #region Utility

        /// <summary>
        /// Label without any device suffix, as used by the associated list.
        /// </summary>
        internal static string GetVisibleName(CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow catalogRow)
        {
            return GetVisibleName(catalogRow, null);
        }

        /// <summary>
        /// Builds "Code Brand Name" separated by single spaces and appends " (tied to &lt;device
        /// label&gt;)" only when a device row is given.
        /// </summary>
        internal static string GetVisibleName(CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow catalogRow, CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.DeviceRow deviceRow)
        {
            string name = catalogRow.Code.ToString() + " " + catalogRow.Brand.ToString() + " " + catalogRow.Name.ToString();
            string devicePart = string.Empty;

            if (deviceRow != null)
            {
                devicePart = " (tied to " + Device.GetVisibleName(deviceRow) + ")";
            }

            return name + devicePart;
        }

        /// <summary>
        /// Rebuilds both lists from the table's current state; does nothing in import mode, where
        /// the lists are hidden. Unlike the constructor, it also loads the associated list for the
        /// dummy device.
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
        /// Lists the catalogs that are not tied to the current device, and labels each with the
        /// device it had at page load, if any.
        /// </summary>
        private void LoadListBoxAvailables()
        {
            listBoxAvailable.Items.Clear();
            keyAvailables = new List<int>();

            // A null result leaves the list and its keys empty.
            CatalogRow[] rows = _caller.Db.GetCatalogNotTiedToDevice(_caller.DeviceId);
            if (rows != null)
            {
                for (int i = 0; i < rows.Length; i++)
                {
                    DeviceRow deviceRowFound = null;
                    // A catalog missing from oldDeviceId, such as one added after page load, makes
                    // the int cast fail. The exception is alerted and logged, and the row is still
                    // listed without a device suffix.
                    try
                    {
                        if ((int)oldDeviceId[rows[i].Id] != BackOfficeWizard.DUMMY_DEVICE)
                        {
                            deviceRowFound = _caller.Db.TryGetDeviceById((int)oldDeviceId[rows[i].Id]);
                        }
                    }
                    catch (Exception ex)
                    {
                        RadWindow.Alert(Log.CreateExceptionMessage(ex));
                        Log.log.LogException("[Catalog][LoadListBoxAvailables]", ex); 
                    }

                    listBoxAvailable.Items.Add(GetVisibleName(rows[i], deviceRowFound));
                    // Added together with the item so that the index of an item and its key stay
                    // in step.
                    keyAvailables.Add(rows[i].Id);
                }
            }
        }

        /// <summary>
        /// Lists the catalogs tied to the current device by their plain labels, with their keys in
        /// the same order.
        /// </summary>
        private void LoadListBoxAssociated()
        {
            listBoxAssociated.Items.Clear();
            keyAssociated = new List<int>();

            CatalogRow[] rows = _caller.Db.GetCatalogTiedToDevice(_caller.DeviceId);
            if (rows != null)
            {
                for (int i = 0; i < rows.Length; i++)
                {
                    listBoxAssociated.Items.Add(GetVisibleName(rows[i]));
                    keyAssociated.Add(rows[i].Id);
                }
            }
        }

        #endregion


        #region Button events

        /// <summary>
        /// For each selected tied catalog, puts back the device it had at page load rather than
        /// simply clearing the tie. A catalog that was on device 5 before being added here returns
        /// to 5. One that started on the current device returns to DUMMY_DEVICE.
        /// </summary>
        private void RemoveAssociation()
        {
            if ((listBoxAssociated.SelectedValue != null))
            {
                List<int> indexes = BackOfficeWizard.GetListBoxSelIndexes(listBoxAssociated);

                int catalogId;
                int deviceId;

                foreach (int index in indexes)
                {
                    catalogId = keyAssociated[index];
                    // Catalogs with no snapshot entry are recorded as untied, so the lookup below
                    // always finds a value.
                    if (!oldDeviceId.ContainsKey(catalogId))
                    {
                        oldDeviceId.Add(catalogId, BackOfficeWizard.DUMMY_DEVICE);
                    }
                    deviceId = (int)oldDeviceId[catalogId];

                    // Keeps the current device from being written back as the catalog's earlier
                    // device.
                    if (deviceId == _caller.DeviceId)
                    {
                        deviceId = BackOfficeWizard.DUMMY_DEVICE;
                    }

                    _caller.Db.SetCatDevAssociation(catalogId, deviceId);
                }

                // Reloads only after the loop, because the selected indexes refer to the lists as
                // they were before any change.
                LoadListBoxes();
            }
        }

        /// <summary>
        /// Ties every selected available catalog to the current device, then rebuilds both lists.
        /// </summary>
        private void AddAssociation()
        {
            if (listBoxAvailable.SelectedValue != null)
            {
                List<int> indexes = BackOfficeWizard.GetListBoxSelIndexes(listBoxAvailable);

                int catalogId;

                foreach (int index in indexes)
                {
                    catalogId = keyAvailables[index];
                    _caller.Db.SetCatDevAssociation(catalogId, _caller.DeviceId);
                }

                LoadListBoxes();
            }
        }

        #endregion


        /// <summary>
        /// When the user picks an available catalog, moves the data form to that row unless an edit
        /// is in progress.
        /// </summary>
        private void listBoxAvailable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAvailable.SelectedIndex > -1)
            {
                // A null flag means CurrentItemChanged is setting this selection itself, so moving
                // the form here would loop back.
                if (_caller.IsUpdating == null)
                {
                    return;
                }

                if (!_caller.IsUpdating.Value)
                {
                    int listBoxSelCatId = keyAvailables[listBoxAvailable.SelectedIndex];
                    ChangeRadDataFormSelection(listBoxSelCatId);
                }
                else
                {
                    // During an add, edit or delete the pick is refused and cleared. The second
                    // SelectionChanged that this raises has index -1 and is ignored.
                    RadWindow.Alert(msgExitEditing);
                    listBoxAvailable.SelectedIndex = -1;
                }
            }
        }

        /// <summary>
        /// Same rules as the available list, with keys read from keyAssociated.
        /// </summary>
        private void listBoxAssociated_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAssociated.SelectedIndex > -1)
            {
                if (_caller.IsUpdating == null)
                {
                    return;
                }

                if (!_caller.IsUpdating.Value)
                {
                    int listBoxSelCatId = keyAssociated[listBoxAssociated.SelectedIndex];
                    ChangeRadDataFormSelection(listBoxSelCatId);
                }
                else
                {
                    RadWindow.Alert(msgExitEditing);
                    listBoxAssociated.SelectedIndex = -1;
                }
            }
        }
        
        /// <summary>
        /// Focusing one list clears the other's selection, so at most one list shows a selection.
        /// </summary>
        private void listBoxAssociated_GotFocus(object sender, RoutedEventArgs e)
        {
            listBoxAvailable.SelectedIndex = -1;
        } 

        private void listBoxAvailable_GotFocus(object sender, RoutedEventArgs e)
        {
            listBoxAssociated.SelectedIndex = -1;
        }

        private void btnRemove_Click(object sender, RoutedEventArgs e)
        {
            RemoveAssociation();
        }

        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            AddAssociation();
        }

        /// <summary>
        /// Scans the form's items from the first until the catalog with the given Id is current. If
        /// no item matches, the form is left on the last item. Each move raises CurrentItemChanged,
        /// which syncs the list selections.
        /// </summary>
        private void ChangeRadDataFormSelection(int listBoxSelCatId)
        {
            catalogDataForm.MoveCurrentToFirst();

            CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow catalogRow = (((DataRowView)catalogDataForm.CurrentItem).Row) as CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow;

            if (catalogRow.Id == listBoxSelCatId)
            {
                return;
            }

            while (catalogDataForm.CanMoveCurrentToNext)
            {
                catalogDataForm.MoveCurrentToNext();

                catalogRow = (((DataRowView)catalogDataForm.CurrentItem).Row) as CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow;

                if (catalogRow.Id == listBoxSelCatId)
                {
                    break;
                }
            }
        }

        /// <summary>
        /// Import mode leaves out Add and Delete, so only existing filtered rows can be edited; the
        /// other mode allows the full set.
        /// </summary>
        private void catalogDataForm_Loaded(object sender, RoutedEventArgs e)
        {
            if (_caller.IsImportLpz)
            {
                catalogDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Edit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Navigation |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Commit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Cancel;
            }
            else
            {
                catalogDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Add |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Delete |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Edit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Navigation |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Commit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Cancel;
            }
        }

        /// <summary>
        /// Prepares the fields of the current row as the form generates them. A new, still detached
        /// row gets an editable Id prefilled with the table's next Id, and its DeviceId is set to
        /// the current device. Existing rows have a locked Id. DeviceId is always read-only and
        /// relabelled.
        /// </summary>
        private void catalogDataForm_AutoGeneratingField(object sender, Telerik.Windows.Controls.Data.DataForm.AutoGeneratingFieldEventArgs e)
        {
            CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow catalogRow = (((DataRowView)(catalogDataForm.CurrentItem)).Row) as CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow;

            if (e.PropertyName == "Id")
            {
                if (catalogRow.RowState == DataRowState.Detached)
                {
                    e.DataField.IsEnabled = true;
                    catalogRow.Id = _caller.Db.GetNextTableId(_caller.Db.Catalog.TableName);
                }
                else
                {
                    e.DataField.IsEnabled = false;
                }
            }
            else if (e.PropertyName == "DeviceId")
            {
                if (catalogRow.RowState == DataRowState.Detached)
                {
                    catalogRow.DeviceId = _caller.DeviceId;
                }

                e.DataField.IsEnabled = false;
                e.DataField.Label = "Device Id";
            }               
            else
            {
                // The Code field's generation is the point at which defaults are applied to a new
                // row.
                if (catalogRow.RowState == DataRowState.Detached && e.PropertyName == "Code")
                {
                    _caller.Db.SetCatalogRowDefault(catalogRow);
                }
            }
        }

        /// <summary>
        /// Runs before a commit. A detached row is first added to the Catalog table so that it is
        /// validated as part of the table.
        /// </summary>
        private void catalogDataForm_ValidatingItem(object sender, System.ComponentModel.CancelEventArgs e)
        {
            CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow catalogRow = (((DataRowView)(catalogDataForm.CurrentItem)).Row) as CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow;

            try
            {
                if (catalogRow.RowState == DataRowState.Detached)
                {
                    BackOfficeWizard.TryAddNewRow(_caller.Db.Catalog, catalogRow);
                }

                string msgVal = _caller.Db.ValidateCatalog(catalogRow);
                if (!string.IsNullOrEmpty(msgVal))
                {
                    // A non-empty validation message is turned into an exception, so it takes the
                    // same path as a failed add.
                    throw new Exception(msgVal);
                }
            }
            catch (Exception ex)
            {
                // Any failure marks the wizard's items as invalid, alerts and logs the message,
                // and cancels the commit, so the form stays in edit mode.
                BackOfficeWizard.AllItemsValid = false;
                
                RadWindow.Alert(ex.Message);
                Log.log.LogException("[Catalog][catalogDataForm_ValidatingItem]", ex);

                e.Cancel = true;
            }
        }      

        /// <summary>
        /// Puts back the buttons shown outside an edit and clears IsUpdating, so the list boxes can
        /// move the form again.
        /// </summary>
        private void catalogDataForm_EditEnded(object sender, Telerik.Windows.Controls.Data.DataForm.EditEndedEventArgs e)
        {
            if (_caller.IsImportLpz)
            {
                catalogDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Edit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Navigation |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Commit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Cancel;
            }
            else
            {
                catalogDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Add |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Delete |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Edit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Navigation |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Commit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Cancel;
            }

            _caller.IsUpdating = false;

            // A cancelled edit only refreshes the form; the tables and lists are left as they
            // were.
            if (e.EditAction == Telerik.Windows.Controls.Data.DataForm.EditAction.Cancel)
            {
                BackOfficeWizard.RefreshRadDataFormInterface(catalogDataForm);
                return;
            }

            if (_caller.IsImportLpz)
            {
                CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow r = (((DataRowView)(catalogDataForm.CurrentItem)).Row) as CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.CatalogRow;
                // In import mode a committed row that is not on the current device is tied to it,
                // so it matches the view's device filter.
                if (_caller.Db.GetCatalogById(r.Id).DeviceId != _caller.DeviceId)
                {
                    _caller.Db.SetCatDevAssociation(r.Id, _caller.DeviceId);
                }
            }
            else
            {
                LoadListBoxes();
            }

            // Reapplies the view's sort or filter after the data has changed.
            InitViews();
        }

        /// <summary>
        /// Ends the delete state set by DeletingItem and drops the removed catalog from the lists.
        /// </summary>
        private void catalogDataForm_DeletedItem(object sender, Telerik.Windows.Controls.Data.DataForm.ItemDeletedEventArgs e)
        {
            _caller.IsUpdating = false;
            LoadListBoxes();
        }

        /// <summary>
        /// Removes Navigation while editing so the user cannot move off the row; import mode still
        /// has no Add or Delete.
        /// </summary>
        private void catalogDataForm_BeginningEdit(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (_caller.IsImportLpz)
            {
                catalogDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Edit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Commit |
                                                           Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Cancel;
            }
            else
            {
                catalogDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Add |
                    Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Delete |
                    Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Edit |
                    Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Commit |
                    Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Cancel;
            }

            // True makes the list box handlers refuse selections until EditEnded or DeletedItem
            // resets the flag.
            _caller.IsUpdating = true;
        }

        private void catalogDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e)
        {
            _caller.IsUpdating = true;
        }

        private void catalogDataForm_DeletingItem(object sender, System.ComponentModel.CancelEventArgs e)
        {
            _caller.IsUpdating = true;
        }

        /// <summary>
        /// Mirrors the form's current row in the list boxes. An empty view gives a null item, and a
        /// new detached row has no list entry, so both are skipped.
        /// </summary>
        private void catalogDataForm_CurrentItemChanged(object sender, EventArgs e)
        {
            if (catalogDataForm.CurrentItem == null)
            {
                return;
            }

            CatalogRow catalogRow = (((DataRowView)(catalogDataForm.CurrentItem)).Row) as CatalogRow;

            if (catalogRow.RowState != DataRowState.Detached)
            {
                // The flag is set to null while selections are changed here, so the
                // SelectionChanged handlers return early instead of moving the form again; the
                // saved value is put back afterwards.
                bool? bTemp = _caller.IsUpdating; _caller.IsUpdating = null;

                int catalogRowId = catalogRow.Id;
                // The available list is tried first. If the catalog is not there, that list is
                // cleared and the associated list is searched; otherwise the associated list is
                // cleared.
                bool inAvailables = BackOfficeWizard.ChangeListBoxSelection(catalogRowId, listBoxAvailable, keyAvailables);

                if (!inAvailables)
                {
                    listBoxAvailable.SelectedIndex = -1;
                    BackOfficeWizard.ChangeListBoxSelection(catalogRowId, listBoxAssociated, keyAssociated);
                }
                else
                {
                    listBoxAssociated.SelectedIndex = -1;
                }

                _caller.IsUpdating = bTemp;
            }
        }


        #region IWizardPage members

        /// <summary>
        /// Rebuilds the lists from the tables' current state each time the wizard enters this page.
        /// </summary>
        public void PageAccess()
        {
            LoadListBoxes();
        }

        public string GetTitle()
        {
            return "Catalog";
        }

        /// <summary>
        /// Both members delegate to the wizard's shared helpers for the catalog form.
        /// </summary>
        public void MoveToFirst()
        {
            BackOfficeWizard.MoveRadDataFormToFirst(catalogDataForm);
        }

        public void ValidateAllItems()
        {
            BackOfficeWizard.ValidateAllItems(catalogDataForm);
        }

        #endregion
    }

}
