/*
 * Lets the user maintain the language table and link languages to the packages of the current
 * device, through a package combo box, a list box of language codes, a grid of language–package
 * links and a RadDataForm over the languages. The combo box fills keyPackages in parallel with its
 * items, and the selected index is used to filter the grid and to add links. The list box and the
 * data form keep each other's current language in step. They use the caller's tri-state IsUpdating
 * flag: true while an edit is pending, false when idle, and null while a programmatic sync must be
 * ignored. When the caller is importing an lpz file, only the grid is shown, read-only and
 * filtered to the imported package.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.DBManager_WPF;

using Telerik.Windows.Controls;
using Telerik.Windows.Controls.Data.DataForm;
using Telerik.Windows.Controls.GridView;

using Log = CalraVia.Data.Backoffice.DBManager_WPF.Log;

namespace CalraVia.Data.Backoffice.Wizard
{
    /// <summary>
    /// Interaction logic for Language.xaml
    /// </summary>
    public partial class Language : Page, IWizardPage
    {
        #region Variables definition

        private BackOfficeWizard _caller;

        /// <summary>
        /// Store key Package of association table.
        /// </summary>
        private List<int> keyPackages;

        /// <summary>
        /// Store langCode to delete on DataEditForm action.
        /// </summary>
        private string langCodeDeleting = string.Empty;

        #endregion Variables definition

        #region Constructor

        /// <summary>
        /// creates a new Language page
        /// </summary>
        /// <param name="caller"></param>
        public Language(BackOfficeWizard caller)
        {
            // The Db resource is registered before InitializeComponent, because the XAML elements
            // built there may look up this key while loading.
            _caller = caller;

            Resources.Add("magratheaDBDataSet_noRel", caller.Db);

            InitializeComponent();

            InitViews();

            if (_caller.IsImportLpz)
            {
                // In import mode only the middle row stays visible, with a fixed height of 424,
                // and both device columns collapse to zero width.
                containerGrid.RowDefinitions[0].Height = new GridLength(0);
                containerGrid.RowDefinitions[1].Height = new GridLength(424);
                containerGrid.RowDefinitions[2].Height = new GridLength(0);

                deviceGrid.ColumnDefinitions[0].Width = new GridLength(0);
                deviceGrid.ColumnDefinitions[1].Width = new GridLength(0);

                //Set readonly on langPack grid
                radGridViewLangPack.IsReadOnly = true;
            }
            else

                // Se il laguageDb management non viene chiamato per caricare un file lpz inizializza i dati dei compoent presenti nella pagina
                if (_caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE)
                {
                    // With the dummy device neither control is filled, so the combo stays empty
                    // and the grid filter below ends up as "PackageId column = -1", which shows no
                    // links.
                    LoadComboBoxPackage();
                    LoadListBoxAvailables();
                }

            // This runs in every mode, and it needs keyPackages only when the combo has a
            // selection.
            LoadGridLangPackAssociated();
        }

        #endregion Constructor

        #region Methods

        private void InitViews()
        {
            var languageViewSource = (System.Windows.Data.CollectionViewSource)FindResource("languageViewSource");

            var view = (System.Windows.Data.BindingListCollectionView)System.Windows.Data.CollectionViewSource.GetDefaultView(_caller.Db.Language);
            // Sorts the language default view, and so the data form's order, by code ascending.
            view.SortDescriptions.Add(new SortDescription(_caller.Db.Language.CodeColumn.ColumnName, ListSortDirection.Ascending));
        }

        /// <summary>
        /// Load package combobox.
        /// </summary>
        private void LoadComboBoxPackage()
        {
            // Clearing the items together with keyPackages keeps combo index i matched to
            // keyPackages[i].
            packageCombo.Items.Clear();

            // Inside this list insert Package primary key
            keyPackages = new List<int>();

            // Insert right string
            MagratheaDBDataSet_noRel.PackageRow[] rows = _caller.Db.GetPackagesTiedToDevice(_caller.DeviceId);
            if (rows != null)
            {
                for (int i = 0; i < rows.Length; i++)
                {
                    keyPackages.Add(rows[i].Id);
                    packageCombo.Items.Add(Package.GetVisibleName(rows[i]));
                }

                // When the index changes, WPF raises packageCombo_SelectionChanged, which reloads
                // the list box and the grid for this package.
                packageCombo.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Load available language listbox.
        /// </summary>
        private void LoadListBoxAvailables()
        {
            listBoxAvailable.Items.Clear();

            // Without a selected package there is nothing to add to, so the list stays empty.
            if (packageCombo.SelectedIndex < 0)
                return;

            var rows = _caller.Db.Language.Rows;
            if (rows != null)
            {
                // Every language code in the table is listed, including codes already linked to
                // the package.
                for (int i = 0; i < rows.Count; i++)
                    listBoxAvailable.Items.Add(((MagratheaDBDataSet_noRel.LanguageRow)rows[i]).Code);
            }
        }

        /// <summary>
        /// Load lang pack grid association
        /// </summary>
        internal void LoadGridLangPackAssociated()
        {
            var langPackViewSource = (System.Windows.Data.CollectionViewSource)FindResource("langPackViewSource");

            var view = (System.Windows.Data.BindingListCollectionView)System.Windows.Data.CollectionViewSource.GetDefaultView(_caller.Db.LanguagePackage);

            // For example, if the third package has key 17, the filter becomes the PackageId
            // column name followed by " = 17".
            if (!_caller.IsImportLpz)
                view.CustomFilter = _caller.Db.LanguagePackage.PackageIdColumn.ColumnName + " = " + (packageCombo.SelectedIndex > -1 ? keyPackages[packageCombo.SelectedIndex].ToString() : "-1");
            else
                view.CustomFilter = _caller.Db.LanguagePackage.PackageIdColumn.ColumnName + " = " + _caller.PackageLpzId.ToString();

            view.SortDescriptions.Add(new SortDescription(_caller.Db.LanguagePackage.IdColumn.ColumnName, ListSortDirection.Ascending));

            // Rebind makes the Telerik grid pick up the new filter and sort.
            radGridViewLangPack.Rebind();
        }

        /// <summary>
        /// Remove language from current package
        /// </summary>
        private void RemoveAssociation()
        {
            // Remove selected item into grid
            if (radGridViewLangPack.SelectedItem != null)
            {
                // The link's primary key is read from the row behind the first selected cell, not
                // from the selected item itself.
                int langPackageId = Convert.ToInt32(((System.Data.DataRowView)((GridViewDataControl)radGridViewLangPack).SelectedCells[0].Item).Row[_caller.Db.LanguagePackage.IdColumn.ColumnName].ToString());

                _caller.Db.RemoveLangPackAssociation(langPackageId);
                LoadGridLangPackAssociated();
            }

            // The selection is cleared even when nothing was removed.
            radGridViewLangPack.SelectedItem = null;
        }

        /// <summary>
        /// Add new language into current package
        /// </summary>
        private void AddAssociation()
        {
            if (listBoxAvailable.SelectedValue != null)
            {
                // keyPackages is indexed by the combo position, so a negative index would throw.
                if (packageCombo.SelectedIndex < 0) return;

                int pkgPrimaryKey = keyPackages[packageCombo.SelectedIndex];
                string newLang;

                // multiple select enabled
                foreach (object item in listBoxAvailable.SelectedItems)
                {
                    // Each selected code becomes its own link to the package, and the grid is
                    // reloaded once after the loop.
                    newLang = item.ToString();
                    _caller.Db.AddLangPackAssociation(newLang, pkgPrimaryKey);
                }
                LoadGridLangPackAssociated();
            }
        }

        /// <summary>
        /// Sync RadDataForm selection when user change listbox selection
        /// </summary>
        /// <param name="selLangCode"></param>
        private void ChangeRadDataFormSelection(string selLangCode)
        {
            // on EVT selChange move to first row
            languageDataForm.MoveCurrentToFirst();

            // The scan starts at the first item and moves forward until the codes match. If no
            // item matches, the form stays on the last item.
            var current = ((System.Data.DataRowView)languageDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.LanguageRow;
            // check first Row
            if (current.Code == selLangCode) return;
            // For example, with codes AA, BB and CC and a target of BB, the form moves once and
            // stops on BB.
            while (languageDataForm.CanMoveCurrentToNext)
            {
                languageDataForm.MoveCurrentToNext();
                current = ((System.Data.DataRowView)languageDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.LanguageRow;
                if (current.Code == selLangCode) break;
            }
        }

        /// <summary>
        /// Sync ListBox selection when user change RadDataFormSelection
        /// </summary>
        private bool ChangeAvailListBoxSelection(string radDataFormLangCode)
        {
            // Returns true and selects the first item with a matching code, or returns false and
            // leaves the selection unchanged.
            for (int i = 0; i < listBoxAvailable.Items.Count; i++)
            {
                if (listBoxAvailable.Items[i].ToString() == radDataFormLangCode)
                {
                    // This raises listBoxAvailable_SelectionChanged, and that handler returns
                    // early because the caller sets IsUpdating to null around this call.
                    listBoxAvailable.SelectedIndex = i;
                    return true;
                }
            }
            return false;
        }

        #endregion Methods

        #region WizardPageArguments Members

        public void PageAccess()
        {
            // Rebuilding the combo each time the page is shown also reloads the list box and the
            // grid for the newly selected package.
            LoadComboBoxPackage();
        }

        public string GetTitle()
        {
            return "Language";
        }

        /// <summary>
        /// Iterate thought the DataForm itens and move to the first item
        /// </summary>
        public void MoveToFirst()
        {
            BackOfficeWizard.MoveRadDataFormToFirst(languageDataForm);
        }

        public void ValidateAllItems()
        {
            BackOfficeWizard.ValidateAllItems(languageDataForm);
        }

        #endregion WizardPageArguments Members

        #region Events

        private void listBoxAvailable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listBoxAvailable.SelectedIndex > -1)
            {
                // Null means the change came from syncing with the data form, so the form must not
                // be moved again.
                if (_caller.IsUpdating == null) return;

                if (!_caller.IsUpdating.Value)
                {
                    var langCode = listBoxAvailable.SelectedValue.ToString();

                    // On EVT listbox selection changed move Radataform to all items
                    // with the same langCode
                    ChangeRadDataFormSelection(langCode);
                }
                else
                {
                    // during dataForm editing don't change the selected item
                    RadWindow.Alert("Before selecting a language inside listbox,\naccept or cancel in memory pending modifications on current language.");
                    // Resetting to -1 raises this handler again, but the index check above ends
                    // that call at once.
                    listBoxAvailable.SelectedIndex = -1;
                }
            }
        }

        private void btnRemove_Click(object sender, RoutedEventArgs e)
        {
            RemoveAssociation();
        }

        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            AddAssociation();
        }

        private void languageDataForm_AutoGeneratingField(object sender, AutoGeneratingFieldEventArgs e)
        {
            // replace *1 *2 in default firmware/software with GL1 and GL2
            e.DataField.Label = e.DataField.Label.ToString().Replace("DefPackage1", "Default Package GL1");
            // The labels are rewritten here because the form generates them automatically from the
            // column names.
            e.DataField.Label = e.DataField.Label.ToString().Replace("DefPackage2", "Default Package GL2");

            // code modification enabled only on Add mode
            var currentRow = ((System.Data.DataRowView)languageDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.LanguageRow;

            if (e.PropertyName == "Code")
            {
                // A detached row is a new item that is not yet in the table, so the code can be
                // typed only while adding. For existing rows the code is locked.
                if (currentRow.RowState == System.Data.DataRowState.Detached)
                    e.DataField.IsEnabled = true;
                else
                    e.DataField.IsEnabled = false;
            }
        }

        /// <summary>
        /// on dataForm wrinting data in dataSet
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void languageDataForm_ValidatingItem(object sender, CancelEventArgs e)
        {
            var currentRow = ((System.Data.DataRowView)languageDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.LanguageRow;

            try
            {
                // A new row must be in the table before ValidateLanguage checks it.
                if (currentRow.RowState == System.Data.DataRowState.Detached)
                    BackOfficeWizard.TryAddNewRow(_caller.Db.Language, currentRow);

                // Controllo campi
                var result = _caller.Db.ValidateLanguage(currentRow);
                // A non-empty string from ValidateLanguage is an error message. It is thrown here
                // so that it follows the same alert, log and cancel path as any other failure.
                if (!string.IsNullOrEmpty(result))
                    throw new Exception(result);
            }
            catch (Exception exc)
            {
                RadWindow.Alert(exc.Message);
                Log.log.LogException("[Language][languageDataForm_ValidatingItem]", exc);
                // Cancelling keeps the form in edit mode with the invalid values.
                e.Cancel = true;
            }
        }

        /// <summary>
        /// on Edit actions(Add/delete/Commit/Cancel) enable/disable buttons inside DataEditForm
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void languageDataForm_EditEnded(object sender, EditEndedEventArgs e)
        {
            // Navigation comes back here because BeginningEdit hides it while an edit is open.
            languageDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Add |
                                              DataFormCommandButtonsVisibility.Commit |
                                              DataFormCommandButtonsVisibility.Delete |
                                              DataFormCommandButtonsVisibility.Cancel |
                                              DataFormCommandButtonsVisibility.Edit |
                                              DataFormCommandButtonsVisibility.Navigation;
            _caller.IsUpdating = false;

            // A cancel only refreshes the form. A commit reloads the list box so that added or
            // renamed codes appear.
            if (e.EditAction == EditAction.Cancel)
                BackOfficeWizard.RefreshRadDataFormInterface(languageDataForm);
            else
                LoadListBoxAvailables();
        }

        /// <summary>
        /// update listbox on item delete
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void languageDataForm_DeletedItem(object sender, ItemDeletedEventArgs e)
        {
            // langCodeDeleting was stored in DeletingItem, because by this point the deleted row
            // can no longer be read.
            _caller.IsUpdating = false;

            // also remove it from all package associated
            _caller.Db.DeleteLangPackByLang(langCodeDeleting);

            // The deleted code is no longer offered in the list box.
            LoadListBoxAvailables();
        }

        private void languageDataForm_BeginningEdit(object sender, CancelEventArgs e)
        {
            // update UI buttons
            languageDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Add |
                                                  DataFormCommandButtonsVisibility.Commit |
                                                  DataFormCommandButtonsVisibility.Delete |
                                                  DataFormCommandButtonsVisibility.Cancel |
                                                  DataFormCommandButtonsVisibility.Edit;

            // While this flag is true, the list box refuses selection changes.
            _caller.IsUpdating = true;
        }

        private void languageDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e)
        {
            _caller.IsUpdating = true;
        }

        private void languageDataForm_DeletingItem(object sender, CancelEventArgs e)
        {
            var currentRow = ((System.Data.DataRowView)languageDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.LanguageRow;
            // The code is saved before deletion, so that DeletedItem can remove the links to it.
            langCodeDeleting = currentRow.Code;

            _caller.IsUpdating = true;
        }

        private void languageDataForm_CurrentItemChanged(object sender, EventArgs e)
        {
            // The current item can be null, for example when the form has no items, so the null
            // check comes first.
            if (languageDataForm.CurrentItem == null) return;

            var current = ((System.Data.DataRowView)languageDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.LanguageRow;

            // A detached new item has no list box entry, so no sync is tried.
            if (current.RowState != System.Data.DataRowState.Detached)
            {
                // The previous flag value is saved and restored, so that an edit in progress stays
                // marked as one after the sync.
                var tmp = _caller.IsUpdating;
                _caller.IsUpdating = null;

                var langcode = current.Code;
                ChangeAvailListBoxSelection(langcode);

                // restore flag
                _caller.IsUpdating = tmp;
            }
        }

        private void packageCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The list box is reloaded first, then the grid is filtered to the newly selected
            // package.
            LoadListBoxAvailables();
            LoadGridLangPackAssociated();
        }

        #endregion Events
    }
}
