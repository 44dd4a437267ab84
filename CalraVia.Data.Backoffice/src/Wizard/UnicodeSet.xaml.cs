/*
 * A WPF wizard page that shows the caller's unicode set rows in a Telerik RadDataForm and lets the
 * user add, edit, delete and clone them, or write the current set to an HTML file. The constructor
 * registers the caller's dataset as a page resource, loads the markup, then narrows the table's
 * default view to the import package's set or sorts it by id. The edit, add and delete events
 * raise and clear the caller's IsUpdating flag, and Clone refuses to run while it is set. Deletion
 * is split over two events: DeletingItem asks for confirmation and stores the set id in a field,
 * and DeletedItem later uses that id to remove the set's range links.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

using System.Data;
using Telerik.Windows.Controls;
using Telerik.Windows.Data;
using Telerik.Windows.Controls.Data.DataForm;
using CalraVia.Data.Backoffice.DBManager_WPF;
using Microsoft.Win32;
using System.Text;

namespace CalraVia.Data.Backoffice.Wizard
{
    /// <summary>
    /// Interaction logic for UnicodeSet.xaml
    /// </summary>
    public partial class UnicodeSet : Page, IWizardPage
    {
        // CALLER
        BackOfficeWizard _caller;

        // CONTROLS
        //      TELERIK
        // unicodeSetDataForm

        // VARIABLES
        int uniSetIdDeleting = -1;
        /// <summary>
        /// Raised only when the user declines the confirmation, and lowered again right after the
        /// delete is cancelled, so it never carries over to the next delete.
        /// </summary>
        bool cancelPendingDelete = false;

        // CONSTRUCTORS
        public UnicodeSet(BackOfficeWizard caller)
        {
            _caller = caller;

            // Added before InitializeComponent so that the markup loaded there can resolve this
            // resource key.
            this.Resources.Add("magratheaDBDataSet_noRel", caller.Db);
            InitializeComponent();
            // Runs after InitializeComponent because it looks up a resource that the markup
            // declares.
            InitViews();

            if (_caller.IsImportLpz)
            {
                unicodeSetDataForm.Header = "Unicode set tied to current package:";
            }
        }

        // INIT 
        private void InitViews()
        {
            System.Windows.Data.CollectionViewSource cvsUS =
                (System.Windows.Data.CollectionViewSource)this.FindResource("unicodeSetViewSource");
            // GetDefaultView returns the view shared by every binding to this table, so the filter
            // or sort set here applies to all of them.
            System.Windows.Data.BindingListCollectionView view =
                (System.Windows.Data.BindingListCollectionView)
                    System.Windows.Data.CollectionViewSource.GetDefaultView(this._caller.Db.UnicodeSet);

            int filter;
            // During a package import with a valid package id, only the set that the package
            // refers to is shown; e.g. a package whose UnicodeSetId is 7 gives the filter "<id
            // column> = 7". Otherwise every set is listed, sorted by ascending id.
            if (_caller.IsImportLpz && _caller.PackageLpzId > -1)
            {
                // Only the unicodeset depending on the package selected
                filter = _caller.Db.GetPackageById(_caller.PackageLpzId).UnicodeSetId;
                view.CustomFilter = _caller.Db.UnicodeSet.IdColumn.ColumnName + " = " + filter.ToString();
            }
            else
            {
                view.SortDescriptions.Add(
                     new SortDescription(_caller.Db.UnicodeSet.IdColumn.ColumnName, ListSortDirection.Ascending)
                     );
            }
        }

        // PUBLIC METHODS
        internal static string GetVisibleName(Database.MagratheaDBDataSet_noRel.UnicodeSetRow unisetRow)
        {
            // Builds a label from the id, a space and the notes; e.g. Id 3 with Notes "Latin"
            // gives "3 Latin".
            string outString = unisetRow.Id.ToString() + " ";
            outString += unisetRow.Notes.ToString();

            return outString;
        }

        #region EVENT METHODS

        #region Unicode SET Details

        /// <summary>
        /// Only the Id field gets special handling. A Detached row is one the form has created but
        /// not yet added to the table, so it receives the next free id and its field stays
        /// editable; ids of existing rows are locked.
        /// </summary>
        private void unicodeSetDataForm_AutoGeneratingField(object sender, AutoGeneratingFieldEventArgs e)
        {
            Database.MagratheaDBDataSet_noRel.UnicodeSetRow rowSelected =
            ((((RadDataForm)sender).CurrentItem) as System.Data.DataRowView).Row as Database.MagratheaDBDataSet_noRel.UnicodeSetRow;

            if (e.PropertyName == "Id")
            {
                if (rowSelected.RowState == System.Data.DataRowState.Detached)
                {//Adding new item
                    e.DataField.IsEnabled = true;
                    rowSelected.Id = _caller.Db.GetNextTableId(_caller.Db.UnicodeSet.TableName);
                }
                else
                {
                    e.DataField.IsEnabled = false;
                }
            }
        }

        private void unicodeSetDataForm_ValidatingItem(object sender, CancelEventArgs e)
        {
            Database.MagratheaDBDataSet_noRel.UnicodeSetRow rowSelected =
            ((((RadDataForm)sender).CurrentItem) as System.Data.DataRowView).Row as Database.MagratheaDBDataSet_noRel.UnicodeSetRow;

            try
            {
                // A new row is first added to the table and then checked. Any exception from
                // adding, or any non-empty message from ValidateUnicodeSet, is shown and logged,
                // and cancelling the event stops the item from being committed.
                if (rowSelected.RowState == System.Data.DataRowState.Detached)
                    //new row
                    BackOfficeWizard.TryAddNewRow(_caller.Db.UnicodeSet, rowSelected);

                string dbError = _caller.Db.ValidateUnicodeSet(rowSelected);
                if (string.IsNullOrEmpty(dbError) == false)
                    throw new Exception(dbError);
            }
            catch (Exception ex)
            {
                RadWindow.Alert(ex.Message);
                Log.log.LogException("[UnicodeSet][unicodeSetDataForm_ValidatingItem]", ex);
                e.Cancel = true; //Do not modify 
            }
        }

        /// <summary>
        /// Undoes BeginningEdit: all buttons come back and IsUpdating is cleared, which lets Clone
        /// run again.
        /// </summary>
        private void unicodeSetDataForm_EditEnded(object sender, EditEndedEventArgs e)
        {
            //restore command buttons
            unicodeSetDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.All;
            _caller.IsUpdating = false;
            if (e.EditAction == EditAction.Cancel)
            {//Refresh(If added, perhaps required refresh Hp)
                // A cancelled edit or add refreshes the form through the shared helper so that it
                // shows the table's current rows again.
                BackOfficeWizard.RefreshRadDataFormInterface(unicodeSetDataForm);
            }
        }

        /// <summary>
        /// Runs after the form has removed the row, so it relies on the id stored by DeletingItem
        /// rather than on the form's current item.
        /// </summary>
        private void unicodeSetDataForm_DeletedItem(object sender, ItemDeletedEventArgs e)
        {
            //remove ref in unisetunirange
            _caller.Db.DeleteUniSetUniRangeByUniSet(uniSetIdDeleting);
            _caller.IsUpdating = false;
        }

        private void unicodeSetDataForm_BeginningEdit(object sender, CancelEventArgs e)
        {
            //hide commit button
            unicodeSetDataForm.CommandButtonsVisibility =
                DataFormCommandButtonsVisibility.Add | DataFormCommandButtonsVisibility.Edit | DataFormCommandButtonsVisibility.Delete
                | DataFormCommandButtonsVisibility.Cancel | DataFormCommandButtonsVisibility.Navigation;
            // Stays set until EditEnded; while it is set, Clone refuses to copy the current row.
            _caller.IsUpdating = true;
        }

        private void unicodeSetDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e)
        {
            // Marks the pending add so that Clone is blocked until the edit ends.
            _caller.IsUpdating = true;
        }

        private void unicodeSetDataForm_DeletingItem(object sender, CancelEventArgs e)
        {

            Database.MagratheaDBDataSet_noRel.UnicodeSetRow rowSelected =
            ((((RadDataForm)sender).CurrentItem) as System.Data.DataRowView).Row as Database.MagratheaDBDataSet_noRel.UnicodeSetRow;

            //Check if unicodeset is tied to package
            Database.MagratheaDBDataSet_noRel.PackageRow[] pkgRows =
                _caller.Db.GetPackagesTiedToUniSet(rowSelected.Id);
            // The user is asked only when at least one package uses this set; otherwise the
            // deletion goes ahead without a prompt.
            if (pkgRows!=null && pkgRows.Length > 0)
            {//Some Packages tied to unicodeSet
                StringBuilder sbPkgNames=new StringBuilder();
                foreach (var pkg in pkgRows)
                {
                    // The three-space separator is placed only before the second and later names;
                    // e.g. two packages give "<name1>   <name2>".
                    if (string.IsNullOrEmpty(sbPkgNames.ToString())==false)
                        sbPkgNames.Append("   ");
                    
                    sbPkgNames.Append(Package.GetVisibleName(pkg));
                }
                // Any answer other than Yes counts as a refusal and cancels the deletion.
                if (System.Windows.MessageBox.Show("Current unicode set is tied to one or more package " + "\n"
                    + "(" + sbPkgNames.ToString() + "). " + "\n"
                    + "Are you sure you want to continue deleting unicode set?\n(Remember to modify packages unicode set after deletion)",
                    GetTitle(), System.Windows.MessageBoxButton.YesNo) != System.Windows.MessageBoxResult.Yes)
                {
                    cancelPendingDelete = true;
                    RadWindow.Alert("Unicode set deletion aborted by user.");
                }

                if (cancelPendingDelete)
                {
                    e.Cancel = true;
                    cancelPendingDelete = false;
                    return;
                }
            }
            //delete unisetunirange rows in where-used event
            uniSetIdDeleting = rowSelected.Id;
            _caller.IsUpdating = true;

        }

        private void unicodeSetDataForm_Loaded(object sender, RoutedEventArgs e)
        {
            if (_caller.IsImportLpz) //Read only data form grids
                unicodeSetDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.None;
        }

        #endregion Unicode SET Details

        #region WIZARD PAGE

        /// <summary>
        /// Walks the view from its first item until it finds the requested id. If no item matches,
        /// the form is left on the last item.
        /// </summary>
        private void ChangeRadDataFormSelection(int selUniSetId)
        {
            unicodeSetDataForm.MoveCurrentToFirst();
            Database.MagratheaDBDataSet_noRel.UnicodeSetRow rowSelected =
                ((unicodeSetDataForm.CurrentItem) as System.Data.DataRowView).Row as Database.MagratheaDBDataSet_noRel.UnicodeSetRow;
            if (rowSelected.Id == selUniSetId)
                return;
            while (unicodeSetDataForm.CanMoveCurrentToNext)
            {
                unicodeSetDataForm.MoveCurrentToNext();
                rowSelected =
                    ((unicodeSetDataForm.CurrentItem) as System.Data.DataRowView).Row as Database.MagratheaDBDataSet_noRel.UnicodeSetRow;
                if (rowSelected.Id == selUniSetId)
                    break;
            }
        }

        #endregion WIZARD PAGE

        #endregion EVENT METHODS

        #region IWizardPage Members

        public void PageAccess()
        {
        }

        public string GetTitle()
        {
            return "Unicode set";
        }

        public void MoveToFirst()
        {
            BackOfficeWizard.MoveRadDataFormToFirst(unicodeSetDataForm);
        }

        public void ValidateAllItems()
        {
            BackOfficeWizard.ValidateAllItems(unicodeSetDataForm);
        }

        #endregion

        /// <summary>
        /// Requires a selected set. The open dialog is used with CheckFileExists off so that the
        /// user can type the name of a file that does not exist yet.
        /// </summary>
        internal void CreateHtmlFile()
        {
            int selectedUnisetId = GetCurrentUniSetId();

            if (selectedUnisetId < 0)
            {
                RadWindow.Alert("No unicode set selected.");
                return;
            }

            OpenFileDialog openFileDialog = new Microsoft.Win32.OpenFileDialog();
            openFileDialog.CheckFileExists = false;
            openFileDialog.DefaultExt = ".htm";
            openFileDialog.Filter = "html files|*.htm; *.html";

            // ShowDialog returns false or null when the user cancels, and then nothing is written.
            bool? dialogResultType = openFileDialog.ShowDialog();
            if (dialogResultType.HasValue && dialogResultType.Value)
            {//OK
                string fullHtmlFileName = openFileDialog.FileName;
                UniSetHtmlFile unisetHtmlColumnFile =
                    new UniSetHtmlFile(_caller.Db, selectedUnisetId, fullHtmlFileName);
                // The outcome is reported to the user only through the alert below; the method
                // itself returns nothing.
                bool htmlCreationResult = unisetHtmlColumnFile.CreateHtmlFile();

                if (htmlCreationResult)
                {
                    RadWindow.Alert("Html file (" + fullHtmlFileName + ") correctly created.");
                }
                else
                {
                    RadWindow.Alert("Unable to create html file (" + fullHtmlFileName + ").");
                }
            }

        } // Create HTML File

        private int GetCurrentUniSetId()
        {
            int selectedUnisetId = -1;

            // A CurrentIndex of -1 means the form has no current item, and callers treat the
            // returned -1 as "nothing selected".
            if (unicodeSetDataForm.CurrentIndex > -1)
            {
                Database.MagratheaDBDataSet_noRel.UnicodeSetRow rowSelected =
                    ((unicodeSetDataForm.CurrentItem) as System.Data.DataRowView).Row as Database.MagratheaDBDataSet_noRel.UnicodeSetRow;
                selectedUnisetId = rowSelected.Id;
            }
            return selectedUnisetId;
        }

        #region CLONE

        /// <summary>
        /// Makes an in-memory copy of the current set that links to the same unicode ranges; the
        /// ranges themselves are not copied.
        /// </summary>
        internal void Clone()
        {
            int selectedUnisetId = GetCurrentUniSetId();

            if (selectedUnisetId < 0)
            {
                RadWindow.Alert("No unicode set selected to clone.");
                return;
            }

            // Refused while an add, edit or delete is pending, because the current row could still
            // hold uncommitted changes.
            if (_caller.IsUpdating == true)
            {
                RadWindow.Alert("Before cloning an unicode set ,\naccept or cancel in memory pending modifications on current unicode set.");
                return;
            }

            Database.MagratheaDBDataSet_noRel.UnicodeSetRow unisetRowToClone =
                ((unicodeSetDataForm.CurrentItem) as System.Data.DataRowView).Row as Database.MagratheaDBDataSet_noRel.UnicodeSetRow;


            //Create new unicondeset
            Database.MagratheaDBDataSet_noRel.UnicodeSetRow newUnisetRow =
                (Database.MagratheaDBDataSet_noRel.UnicodeSetRow)_caller.Db.UnicodeSet.NewRow();
            newUnisetRow.Id = _caller.Db.GetNextTableId(_caller.Db.UnicodeSet.TableName);
            // The new notes are "Copy of " followed by the original notes, or by the original id
            // when the notes are empty; e.g. cloning set 5 with no notes gives "Copy of 5".
            newUnisetRow.Notes = "Copy of " + (string.IsNullOrEmpty(unisetRowToClone.Notes) ?
                                                                  unisetRowToClone.Id.ToString() : unisetRowToClone.Notes);
            // The new set row is added before the link rows that refer to its id.
            _caller.Db.UnicodeSet.Rows.Add(newUnisetRow);

            //Renum uniset unirange
            Database.MagratheaDBDataSet_noRel.UnicodeRangeRow[] unirangeRows =
                _caller.Db.GetUnicodeRangesTiedToUnicodeSet(selectedUnisetId);

            // One link row is added for each range tied to the original set, so the clone has the
            // same ranges under its own id.
            if (unirangeRows != null)
            {
                foreach (Database.MagratheaDBDataSet_noRel.UnicodeRangeRow ur in unirangeRows)
                {
                    Database.MagratheaDBDataSet_noRel.UnicodeSetUnicodeRangeRow newUrus =
                        (Database.MagratheaDBDataSet_noRel.UnicodeSetUnicodeRangeRow)_caller.Db.UnicodeSetUnicodeRange.NewRow();
                    newUrus.UnicodeSetId = newUnisetRow.Id;
                    newUrus.UnicodeRangeId = ur.Id;
                    _caller.Db.UnicodeSetUnicodeRange.Rows.Add(newUrus);
                }
            }

            //Refresh radDataform
            BackOfficeWizard.RefreshRadDataFormInterface(unicodeSetDataForm);
            // Runs after the refresh so that the new row is already in the form when it is
            // searched for.
            ChangeRadDataFormSelection(newUnisetRow.Id);
            RadWindow.Alert("Unicode set \"" + GetVisibleName(newUnisetRow) + "\" correctly created in memory.\nRemember to save it to database.");
        }

        #endregion CLONE

    }
}
