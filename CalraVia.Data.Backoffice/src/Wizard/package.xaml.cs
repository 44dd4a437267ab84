/*
 * Edits the rows of the caller's Package table through a Telerik data form, and links packages to
 * a firmware chosen from those tied to the current device. The firmware combo drives two list
 * boxes: packages free from that firmware and packages tied to it. Parallel key lists hold row ids
 * in the same order as the combo and list items, so a selection index maps to an id. Selecting a
 * list item moves the form to that package, and moving the form selects the matching list item;
 * the caller's IsUpdating flag (true while editing, null during programmatic selection) keeps the
 * two from looping. In lpz import mode the shared view is filtered to the imported package and the
 * upper grid rows and form buttons are hidden.
 */
using CalraVia.Data.Backoffice.Database;
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows;
using System.Linq;
using System.Data;
using System.ComponentModel;
using CalraVia.Data.Backoffice.DBManager_WPF;
using System.Windows.Data;

namespace CalraVia.Data.Backoffice.Wizard
{
    /// <summary>
    /// Interaction logic for package.xaml
    /// </summary>
    public partial class Package : Page, IWizardPage
    {
        /// <summary>
        /// Prefix stripped by LangPackCmbItem.GL, so an item named "GL21" yields the GL value "21".
        /// </summary>
        public static string GL_PREFIX = "GL";

        BackOfficeWizard _caller;
        /// <summary>
        /// Holds firmware ids at the same indexes as the firmwareCombo items; rebuilt by
        /// LoadComboBoxFirmware.
        /// </summary>
        List<int> keyFirmwares;
        /// <summary>
        /// Ids of listBoxAssociated items, index-aligned with that list; rebuilt on every reload.
        /// </summary>
        List<int> keyAssociated;
        /// <summary>
        /// Ids of listBoxAvailable items, index-aligned with that list; rebuilt on every reload.
        /// </summary>
        List<int> keyAvailables;

        /// <summary>
        /// Builds a new list on each call, so the Name and GL combos never share item instances.
        /// Each item exposes both the full name and its derived GL, so "GL13" shows as "GL13" in
        /// one combo and "13" in the other.
        /// </summary>
        List<LangPackCmbItem> GetLangPackItems()
        {
            return new List<LangPackCmbItem>
            {
                new LangPackCmbItem{
                    Name = "GL1"
                },
                new LangPackCmbItem{
                    Name = "GL2"
                },
                new LangPackCmbItem{
                    Name = "GL3"
                },
                new LangPackCmbItem{
                    Name = "GL4"
                },
                new LangPackCmbItem{
                    Name = "GL5"
                },
                new LangPackCmbItem{
                    Name = "GL6"
                },
                new LangPackCmbItem{
                    Name = "GL11"
                },
                new LangPackCmbItem{
                    Name = "GL12"
                },
                new LangPackCmbItem{
                    Name = "GL13"
                },
                new LangPackCmbItem{
                    Name = "GL14"
                },
                new LangPackCmbItem{
                    Name = "GL21"
                },
                new LangPackCmbItem{
                    Name = "GL22"
                },
                new LangPackCmbItem{
                    Name = "GL31"
                },
                new LangPackCmbItem{
                    Name = "GL32"
                },
                new LangPackCmbItem{
                    Name = "GL33"
                },
                new LangPackCmbItem{
                    Name = "GL41"
                },
                new LangPackCmbItem{
                    Name = "GL42"
                },
                new LangPackCmbItem{
                    Name = "GL43"
                },
                new LangPackCmbItem{
                    Name = "GL51"
                },
                new LangPackCmbItem{
                    Name = "GL52"
                },
                new LangPackCmbItem{
                    Name = "GL53"
                },
                new LangPackCmbItem{
                    Name = "GL61"
                },
                new LangPackCmbItem{
                    Name = "GL62"
                }
            };
        }
        /// <summary>
        /// Carries the id of the row being deleted from DeletingItem to DeletedItem; -1 until a
        /// delete starts.
        /// </summary>
        int packIdDeleting = -1;

        public Package(BackOfficeWizard caller)
        {
            _caller = caller;
            // Registered before InitializeComponent so that XAML references to this resource key
            // can resolve while the markup loads.
            Resources.Add("magratheaDBDataSet_noRel",
                          caller.Db);

            InitializeComponent();

            // Runs after InitializeComponent because it looks up a resource declared in the XAML.
            InitViews();

            if (_caller.IsImportLpz)
            {
                // Zero height hides the content of the first two grid rows; in this mode the
                // firmware combo is also never filled here.
                containerGrid.RowDefinitions[0].Height = new GridLength(0);
                containerGrid.RowDefinitions[1].Height = new GridLength(0);

                packageDataForm.Header = "Package imported from lpz file:";
            }
            else
            {
                // For the dummy device the combo stays empty, so SelectedIndex remains -1 and both
                // list loaders return early.
                if (_caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE)
                    LoadComboBoxFirmware();
            }
        }

        void InitViews()
        {
            System.Windows.Data.CollectionViewSource packageViewSource = ((System.Windows.Data.CollectionViewSource)(FindResource("packageViewSource")));
            // The default view of the Package table is shared with anything bound to that table,
            // so the filter or sort set below applies there too.
            BindingListCollectionView view = (BindingListCollectionView)CollectionViewSource.GetDefaultView(_caller.Db.Package);
            if (_caller.IsImportLpz)
            {
                // Restricts the view to the single imported row, e.g. "Id = 7" when PackageLpzId
                // is 7 and the column is named Id.
                view.CustomFilter = _caller.Db.Package.IdColumn.ColumnName + " = " + _caller.PackageLpzId.ToString();
            }
            else
            {
                // Outside import mode, rows are ordered by ascending id, which is the order
                // ChangeRadDataFormSelection walks.
                view.SortDescriptions.Add(new System.ComponentModel.SortDescription(_caller.Db.Package.IdColumn.ColumnName,
                                                                                    System.ComponentModel.ListSortDirection.Ascending));
            }
        }

        /// <summary>
        /// Clears the combo and rebuilds keyFirmwares in step with it. Setting SelectedIndex to 0
        /// raises SelectionChanged, which reloads both list boxes for the first firmware.
        /// </summary>
        void LoadComboBoxFirmware()
        {
            firmwareCombo.Items.Clear();
            keyFirmwares = new List<int>();
            MagratheaDBDataSet_noRel.FirmwareRow[] fmts = _caller.Db.GetFirmwareTiedToDevice(_caller.DeviceId);
            // When no array comes back, the combo stays empty and keyFirmwares stays empty.
            if (fmts != null)
            {
                for (int i = 0; i < fmts.Length; i++)
                {
                    keyFirmwares.Add(fmts[i].Id);
                    firmwareCombo.Items.Add(Firmware.GetVisibleName(fmts[i]));
                }
                firmwareCombo.SelectedIndex = 0;
            }
        }

        internal static string GetVisibleName(MagratheaDBDataSet_noRel.PackageRow packageRow)
        {
            // Joins five fields with spaces; Name "GL1", GL "1", Version 2, Release 0, Build 5
            // gives "GL1 1 2 0 5".
            return String.Format("{0} {1} {2} {3} {4}",
                                 packageRow.Name.ToString(),
                                 packageRow.GL.ToString(),
                                 packageRow.Version.ToString(),
                                 packageRow.Release.ToString(),
                                 packageRow.Build.ToString());
        }

        /// <summary>
        /// method called when firmwareCombo selection changed ended
        /// </summary>
        void LoadListBoxes()
        {
            // Each loader clears its list and rebuilds its own key list, so after this call both
            // lists match the current firmware.
            LoadListBoxAvailables();
            LoadListBoxAssociated();
        }

        /// <summary>
        /// loads listbox with all packages free from association with selected firmware
        /// </summary>
        void LoadListBoxAvailables()
        {
            // Clearing happens before the early return, so with no firmware selected both the list
            // and its keys end up empty.
            listBoxAvailable.Items.Clear();
            keyAvailables = new List<int>();
            if (firmwareCombo.SelectedIndex < 0)
                return;

            MagratheaDBDataSet_noRel.PackageRow[] packs = _caller.Db.GetPackagesFreeFromFirmware(keyFirmwares[firmwareCombo.SelectedIndex]);
            if (packs != null)
            {
                for (int i = 0; i < packs.Length; i++)
                {
                    // Item and id are appended together, keeping keyAvailables[i] the id of the
                    // i-th list entry.
                    listBoxAvailable.Items.Add(GetVisibleName(packs[i]));
                    keyAvailables.Add(packs[i].Id);
                }
            }
        }

        /// <summary>
        /// loads listbox with all packages associated with selected firmware
        /// </summary>
        void LoadListBoxAssociated()
        {
            listBoxAssociated.Items.Clear();
            keyAssociated = new List<int>();
            if (firmwareCombo.SelectedIndex < 0)
                return;

            MagratheaDBDataSet_noRel.PackageRow[] packs = _caller.Db.GetPackagesTiedToFirmware(keyFirmwares[firmwareCombo.SelectedIndex]);
            if (packs != null)
            {
                for (int i = 0; i < packs.Length; i++)
                {
                    // Same pairing as in the available list: keyAssociated[i] is the id of the
                    // i-th entry.
                    listBoxAssociated.Items.Add(GetVisibleName(packs[i]));
                    keyAssociated.Add(packs[i].Id);
                }
            }
        }

        /// <summary>
        /// method called when button "<<" is clicked,
        /// removes the association between the selected firmware and the selected package
        /// (note: a selection could contain more than a package - free selection has been activated)
        /// </summary>
        void RemoveAssociation()
        {
            if (listBoxAssociated.SelectedValue == null)
                return;

            if (firmwareCombo.SelectedIndex < 0)
                return;

            // These indexes are looked up in keyAssociated, which stays aligned because the lists
            // are only reloaded after the loop ends.
            List<int> Indexes = BackOfficeWizard.GetListBoxSelIndexes(listBoxAssociated);
            foreach (int i in Indexes)
            {
                _caller.Db.RemoveFirmPackAssociation(keyFirmwares[firmwareCombo.SelectedIndex],
                                                          keyAssociated[i]);
            }
            // The reload moves the unlinked packages from the associated list into the available
            // one.
            LoadListBoxes();
        }

        /// <summary>
        /// method called when button ">>" is clicked,
        /// creates an association betweeen the selected firmware and the selected package
        /// (note: a selection could contain more than a package - free selection has been activated)
        /// </summary>
        void AddAssociation()
        {
            if (listBoxAvailable.SelectedValue == null)
                return;

            if (firmwareCombo.SelectedIndex < 0)
                return;
            // Indexes are resolved through keyAvailables before any reload changes the list.
            List<int> Indexes = BackOfficeWizard.GetListBoxSelIndexes(listBoxAvailable);
            foreach (int i in Indexes)
            {
                _caller.Db.AddFirmPackAssociation(keyFirmwares[firmwareCombo.SelectedIndex],
                                                       keyAvailables[i]);
            }
            // The reload moves the newly linked packages into the associated list.
            LoadListBoxes();
        }

        private void listBoxAvailable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Setting SelectedIndex to -1 also raises this event, and this check ignores that
            // case.
            if (listBoxAvailable.SelectedIndex > -1)
            {
                // Null means CurrentItemChanged is setting the selection itself, so the form is
                // not moved back.
                if (_caller.IsUpdating != null)
                {
                    if (!(bool)_caller.IsUpdating)
                    {
                        int key = keyAvailables[listBoxAvailable.SelectedIndex];
                        ChangeRadDataFormSelection(key);
                    }
                    else
                    {
                        // True means an edit, add or delete is pending. The user is warned and the
                        // selection cleared; that clearing re-enters this handler with -1 and is
                        // ignored.
                        Telerik.Windows.Controls.RadWindow.Alert("Before selecting a package inside listboxes,\naccept or cancel in memory pending modifications on current package.");
                        listBoxAvailable.SelectedIndex = -1;
                    }
                }
            }
        }

        private void listBoxAssociated_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAssociated.SelectedIndex > -1)
            {
                if (_caller.IsUpdating != null)
                {
                    if (!(bool)_caller.IsUpdating)
                    {
                        int key = keyAssociated[listBoxAssociated.SelectedIndex];
                        ChangeRadDataFormSelection(key);
                    }
                    else
                    {
                        Telerik.Windows.Controls.RadWindow.Alert("Before selecting a package inside listboxes,\naccept or cancel in memory pending modifications on current package.");
                        listBoxAssociated.SelectedIndex = -1;
                    }
                }
            }
        }

        private void listBoxAssociated_GotFocus(object sender, RoutedEventArgs e)
        {
            // Focusing one list clears the other, so only one list box shows a selection at a
            // time.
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
        /// Scans the form from its first item forward until the id matches or there is no next
        /// item. With ids 1, 2, 5 and a target of 5 it moves twice; if the id is absent the form
        /// ends on the last item.
        /// </summary>
        void ChangeRadDataFormSelection(int listBoxSelPackId)
        {
            packageDataForm.MoveCurrentToFirst();
            MagratheaDBDataSet_noRel.PackageRow packRow = (MagratheaDBDataSet_noRel.PackageRow)
                                                    ((DataRowView)packageDataForm.CurrentItem).Row;
            while (packRow.Id != listBoxSelPackId && packageDataForm.CanMoveCurrentToNext)
            {
                packageDataForm.MoveCurrentToNext();
                packRow = (MagratheaDBDataSet_noRel.PackageRow)
                                                ((DataRowView)packageDataForm.CurrentItem).Row;
            }
        }

        private void packageDataForm_AutoGeneratingField(object sender, Telerik.Windows.Controls.Data.DataForm.AutoGeneratingFieldEventArgs e)
        {
            // Raised once per generated field; the label text is rewritten before the
            // field-specific replacements below.
            e.DataField.Label = ((string)e.DataField.Label).Replace("UnicodeSetId", "Unicode set id");

            MagratheaDBDataSet_noRel.PackageRow packRow = (MagratheaDBDataSet_noRel.PackageRow)
                                                    ((DataRowView)packageDataForm.CurrentItem).Row;

            if (e.PropertyName == "Id")
            {
                // A detached row is a new item not yet in the table. It is given the next table id
                // and the field stays editable; existing rows get a locked Id.
                if (packRow.RowState == DataRowState.Detached)
                {
                    e.DataField.IsEnabled = true;
                    packRow.Id = _caller.Db.GetNextTableId(_caller.Db.Package.TableName);
                }
                else
                    e.DataField.IsEnabled = false;
            }

            if (e.PropertyName == "Name")
            {
                // Replaces the text field with a combo whose shown and stored value is the full
                // item name, e.g. "GL12".
                e.DataField = new Telerik.Windows.Controls.DataFormComboBoxField
                {
                    DataMemberBinding = new Binding("Name") { Mode = BindingMode.TwoWay },
                    ItemsSource = GetLangPackItems(),
                    DisplayMemberPath = "Name",
                    SelectedValuePath = "Name"
                };
                e.DataField.Label = "Name";
            }

            if (e.PropertyName == "GL")
            {
                // Shows and stores the derived GL value, so picking the "GL12" item writes "12"
                // into the GL column.
                e.DataField = new Telerik.Windows.Controls.DataFormComboBoxField
                {
                    DataMemberBinding = new Binding("GL") { Mode = BindingMode.TwoWay },
                    ItemsSource = GetLangPackItems(),
                    DisplayMemberPath = "GL",
                    SelectedValuePath = "GL"
                };
                e.DataField.Label = "GL";
            }

            if (e.PropertyName == "UnicodeSetId")
            {
                // Lists every unicode set by its Notes text while writing the chosen set's Id into
                // UnicodeSetId.
                e.DataField = new Telerik.Windows.Controls.DataFormComboBoxField
                {
                    DataMemberBinding = new Binding("UnicodeSetId") { Mode = BindingMode.TwoWay },
                    ItemsSource = _caller.Db.GetAllUnicodeSet(),
                    DisplayMemberPath = "Notes",
                    SelectedValuePath = "Id"
                };
                e.DataField.Label = "Unicode set";
            }
        }

        private void packageDataForm_ValidatingItem(object sender, CancelEventArgs e)
        {
            MagratheaDBDataSet_noRel.PackageRow packRow = (MagratheaDBDataSet_noRel.PackageRow)
                                                    ((DataRowView)packageDataForm.CurrentItem).Row;
            try
            {
                // A new row is added to the table before ValidatePackage is called.
                if (packRow.RowState == DataRowState.Detached)
                    BackOfficeWizard.TryAddNewRow(_caller.Db.Package,
                                      packRow);

                string ret = _caller.Db.ValidatePackage(packRow);
                // A non-empty message counts as failure; throwing routes it into the same alert,
                // log and cancel path as any other exception.
                if (!string.IsNullOrEmpty(ret))
                    throw new Exception(ret);
            }
            catch (Exception ex)
            {
                Telerik.Windows.Controls.RadWindow.Alert(ex.Message);
                Log.log.LogException("[Package][packageDataForm_ValidatingItem]", ex);
                // Cancelling keeps the form in edit mode so the user can correct the item.
                e.Cancel = true;
            }
        }

        private void packageDataForm_EditEnded(object sender, Telerik.Windows.Controls.Data.DataForm.EditEndedEventArgs e)
        {
            // Restores the full button set that BeginningEdit narrowed and clears the pending-edit
            // flag.
            packageDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.All;
            _caller.IsUpdating = false;
            // On cancel the form display is refreshed; on commit the lists are reloaded, since a
            // new or renamed package changes their content and text.
            if (e.EditAction == Telerik.Windows.Controls.Data.DataForm.EditAction.Cancel)
                BackOfficeWizard.RefreshRadDataFormInterface(packageDataForm);
            else
                LoadListBoxes();
        }

        private void packageDataForm_DeletedItem(object sender, Telerik.Windows.Controls.Data.DataForm.ItemDeletedEventArgs e)
        {
            _caller.IsUpdating = false;
            // Removes the firmware and language-pack links of the deleted package, using the id
            // saved in DeletingItem, before the lists are rebuilt.
            _caller.Db.DeleteFirmPackByPack(packIdDeleting);
            _caller.Db.DeleteLangPackByPack(packIdDeleting);
            LoadListBoxes();
        }

        private void packageDataForm_BeginningEdit(object sender, CancelEventArgs e)
        {
            // While editing, only the listed command buttons are shown; EditEnded restores the
            // full set.
            packageDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Add |
                                                 Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Delete |
                                                 Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Edit |
                                                 Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Commit |
                                                 Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.Cancel;
            // Blocks list box selection until EditEnded clears the flag.
            _caller.IsUpdating = true;
        }

        private void packageDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e)
        {
            // Adding counts as a pending change until EditEnded clears the flag.
            _caller.IsUpdating = true;
        }

        private void packageDataForm_DeletingItem(object sender, CancelEventArgs e)
        {
            MagratheaDBDataSet_noRel.PackageRow packRow = (MagratheaDBDataSet_noRel.PackageRow)
                                                    ((DataRowView)packageDataForm.CurrentItem).Row;
            // Saved here for DeletedItem, which removes the links tied to this id.
            packIdDeleting = packRow.Id;
            _caller.IsUpdating = true;
        }

        private void packageDataForm_CurrentItemChanged(object sender, EventArgs e)
        {
            if (packageDataForm.CurrentItem == null)
                return;
            MagratheaDBDataSet_noRel.PackageRow packRow = (MagratheaDBDataSet_noRel.PackageRow)
                                                    ((DataRowView)packageDataForm.CurrentItem).Row;
            // New detached rows appear in neither list, so no list selection is attempted for
            // them.
            if (packRow.RowState != DataRowState.Detached)
            {
                bool? oldVal = _caller.IsUpdating;
                // Null makes both list SelectionChanged handlers do nothing while the selection is
                // set here; the previous value is restored afterwards.
                _caller.IsUpdating = null;
                int Id = packRow.Id;
                // Searches the available list first; when the id is not found there, that list is
                // cleared and the associated list is tried instead.
                bool r = BackOfficeWizard.ChangeListBoxSelection(Id, listBoxAvailable, keyAvailables);
                if (r == false)
                {
                    listBoxAvailable.SelectedIndex = -1;
                    BackOfficeWizard.ChangeListBoxSelection(Id, listBoxAssociated, keyAssociated);
                }
                else
                {
                    listBoxAssociated.SelectedIndex = -1;
                }
                _caller.IsUpdating = oldVal;
            }
        }
       
        private void firmwareCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // A firmware change rebuilds both lists and their key lists for the new selection.
            LoadListBoxes();
        }

        public void PageAccess()
        {
            // Reloads the firmware combo on each page access, which cascades into reloading both
            // list boxes.
            LoadComboBoxFirmware();
        }

        public string GetTitle()
        {
            return "Package";
        }

        public void MoveToFirst()
        {
            BackOfficeWizard.MoveRadDataFormToFirst(packageDataForm);
        }

        public void ValidateAllItems()
        {
            BackOfficeWizard.ValidateAllItems(packageDataForm);
        }

        private void packageDataForm_Loaded(object sender, RoutedEventArgs e)
        {
            if (_caller.IsImportLpz)
            {
                // Done once the form is loaded, so the imported package can only be viewed, with
                // no add, edit or delete buttons.
                packageDataForm.CommandButtonsVisibility = Telerik.Windows.Controls.Data.DataForm.DataFormCommandButtonsVisibility.None;
            }
        }
    }

    /// <summary>
    /// Item type for the Name and GL combos; both values come from the single Name string.
    /// </summary>
    public class LangPackCmbItem
    {
        public string Name { get; set; }
        /// <summary>
        /// Upper-cases and removes every "GL" occurrence, so "gl12" becomes "GL12" and then "12".
        /// </summary>
        public string GL { get { return Name.ToUpper().Replace(Package.GL_PREFIX, ""); } }
    }
}
