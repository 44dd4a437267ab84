using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using CalraVia.Data.Backoffice.DBManager_WPF;
using CalraVia.Data.Backoffice.Database;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.Data.DataForm;


namespace CalraVia.Data.Backoffice.Wizard
{
    /// <summary>
    /// Interaction logic for file.xaml
    /// </summary>
    public partial class File : System.Windows.Controls.Page, IWizardPage
    {
        #region Accessors

        /// <summary>
        /// the main form
        /// </summary>
        private BackOfficeWizard _caller;

        #endregion


        #region vars

        /// <summary>
        /// Keys storing packages
        /// </summary>
        private List<int> keyPackages;

        /// <summary>
        /// Keys storing files
        /// </summary>
        private List<int> keyAssociated;

        #endregion


        public File(BackOfficeWizard caller)
        {
            _caller = caller;

            // create resources pointing datasource
            this.Resources.Add("magratheaDBDataSet_noRel", caller.Db);

            // All WPFcontrols are inizialized.
            InitializeComponent();

            // init views
            InitViews();
            
            // Load ComboBox data
            if (_caller.IsImportLpz == true)
            {
                // hides comboDevice combo box
                this.containerGrid.RowDefinitions[0].Height = new GridLength(0);
                this.containerGrid.RowDefinitions[1].Height = new GridLength(0);
                // change header
                fileDataForm.Header = "Files tied to current package:";
            }
            else if (_caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE)   // Load packages only if a device id is selected
            {
                LoadComboBoxPackage();
            }
            
        }


        /// <summary>
        /// Inizialize rad data forms
        /// </summary>
        private void InitViews()
        {
            var itemSortSource = (System.Windows.Data.CollectionViewSource)(FindResource("fileViewSource"));
            var defaultView = (System.Windows.Data.BindingListCollectionView)System.Windows.Data.CollectionViewSource.GetDefaultView(_caller.Db.File);

            if (_caller.IsImportLpz == true)
                defaultView.CustomFilter = _caller.Db.File.PackageIdColumn.ColumnName + " = " + _caller.PackageLpzId.ToString();
            else
                defaultView.SortDescriptions.Add(
                    new System.ComponentModel.SortDescription(_caller.Db.File.IdColumn.ColumnName,
                    System.ComponentModel.ListSortDirection.Ascending));
        }

        
        /// <summary>
        /// Loads packages in combo box
        /// </summary>
        private void LoadComboBoxPackage()
        {
            // Clear ComboBox
            this.packageCombo.Items.Clear();
            keyPackages = new List<int>();

            // Loads the package ComboBox
            MagratheaDBDataSet_noRel.PackageRow[] auxArray = _caller.Db.GetPackagesTiedToDevice(_caller.DeviceId);

            // checks if there are packages
            if (auxArray != null)
            {
                for (int i = 0; i < auxArray.Length; i++)
                {
                    // Associate the ComboBox item with its ID
                    keyPackages.Add(auxArray[i].Id);
                    this.packageCombo.Items.Add(Package.GetVisibleName(auxArray[i]));
                }

                // Select the first row as default, if any
                this.packageCombo.SelectedIndex = 0;
            }
        }

        
        /// <summary>
        /// Returns the representative name of a file
        /// </summary>
        /// <param name="fileRow">file row</param>
        /// <returns>File name</returns>
        internal static string GetVisibleName(MagratheaDBDataSet_noRel.FileRow fileRow)
        {
            return fileRow.Filename.ToString();
        }


        /// <summary>
        /// Loads the file tied to a package in the files list box.
        /// </summary>
        void LoadListBoxAssociated()
        {
            // Clears the ListBox
            listBoxAssociated.Items.Clear();
            keyAssociated = new List<int>();

            // check if selection in package combo available
            if (packageCombo.SelectedIndex < 0)
                return;

            // Updates the ListBox
            MagratheaDBDataSet_noRel.FileRow[] filesArray
                = _caller.Db.GetFilesTiedToPackage(keyPackages[packageCombo.SelectedIndex]);
            if (filesArray != null)
            {
                for (int i = 0; i < filesArray.Length; i++)
                {
                    listBoxAssociated.Items.Add(GetVisibleName(filesArray[i]));
                    keyAssociated.Add(filesArray[i].Id);
                }
            }
        }

        #region control event handlers
        /// <summary>
        /// Selects a file in the RadDataForm.
        /// </summary>
        /// <param name="sender">The list box</param>
        /// <param name="e">Selection changed event arguments</param>
        private void listBoxAssociated_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // We don't want a cascade effect on events
            if (this.listBoxAssociated.SelectedIndex > -1 && _caller.IsUpdating != null)
            {
                if (_caller.IsUpdating == false)
                {
                    // Loads the selected file data into the DataForm
                    int key = keyAssociated[this.listBoxAssociated.SelectedIndex];
                    ChangeRadDataFormSelection(key);
                }
                else // DataForm edit mode ongoing
                {
                    RadWindow.Alert("Before selecting a file inside listbox,\naccept or cancel in memory pending modifications on current file.");
                    this.listBoxAssociated.SelectedIndex = -1;
                }
            }

        }


        /// <summary>
        /// Sets the selection in the RadDataForm according to the selected ListBox item.
        /// </summary>
        /// <param name="listBoxSelFileId">The id of the file selected in the list box, that will move the data form select item</param>
        private void ChangeRadDataFormSelection(int listBoxSelFileId)
        {
            this.fileDataForm.MoveCurrentToFirst();
            MagratheaDBDataSet_noRel.FileRow currentRow = ((MagratheaDBDataSet_noRel.FileRow)((System.Data.DataRowView)this.fileDataForm.CurrentItem).Row);
            while (currentRow.Id != listBoxSelFileId && this.fileDataForm.CanMoveCurrentToNext)
            {
                this.fileDataForm.MoveCurrentToNext();
                currentRow = ((MagratheaDBDataSet_noRel.FileRow)((System.Data.DataRowView)this.fileDataForm.CurrentItem).Row);
            }

        }


        /// <summary>
        /// Handles the RadDataForm auto generating fields.
        /// </summary>
        /// <param name="sender">The RadDataForm</param>
        /// <param name="e">Auto generating field event arguments</param>
        private void fileDataForm_AutoGeneratingField(object sender, AutoGeneratingFieldEventArgs e)
        {
            e.DataField.Label = e.DataField.Label.ToString().Replace("PackageId", "Package id");
            e.DataField.Label = e.DataField.Label.ToString().Replace("Filename", "File name");

            MagratheaDBDataSet_noRel.FileRow auxRow = ((MagratheaDBDataSet_noRel.FileRow)((System.Data.DataRowView)this.fileDataForm.CurrentItem).Row);
            // Key management
            if (e.PropertyName == "Id")
            {
                if (auxRow.RowState == DataRowState.Detached)
                {
                    e.DataField.IsEnabled = true;
                    auxRow.Id = _caller.Db.GetNextTableId(_caller.Db.File.TableName);
                }
                else
                {
                    e.DataField.IsEnabled = false;
                }
            }
        }


        /// <summary>
        /// Performs all additional controls and actions to be done before the rows gets updated into the DB.
        /// If controls return errors it shows them in message box and cancels the row insert.
        /// In order to update the view we call LoadListBoxAssociated() at:
        /// - SelectionChanged event for insert or update operations    
        /// - Deleted Item for remove operation.
        /// </summary>
        /// <param name="sender">The radDataForm</param>
        /// <param name="e">Cancel Item event arguments</param>
        private void fileDataForm_ValidatingItem(object sender, CancelEventArgs e)
        {
            MagratheaDBDataSet_noRel.FileRow fileRow = ((MagratheaDBDataSet_noRel.FileRow)((System.Data.DataRowView)this.fileDataForm.CurrentItem).Row);

            try
            {
                // check for insert operation 
                if (fileRow.RowState == DataRowState.Detached)      // inser operation
                    BackOfficeWizard.TryAddNewRow(_caller.Db.File, fileRow);

                // check data
                string error = _caller.Db.ValidateFile(fileRow);
                if (!String.IsNullOrEmpty(error))              // there are error(s)
                {
                    throw new Exception(error);
                }
            }
            catch (Exception exception)
            {
                // An exception occurred. Show its messagge, log it and cancel
                RadWindow.Alert(exception.Message);
                Log.log.LogException("[File][fileDataForm_ValidatingItem]", exception);
                e.Cancel = true;
            }
        }


        /// <summary>
        /// Changes the RadDataForm interface after edit operations.
        /// In order to update the view we call LoadListBoxAssociated() at:
        /// - SelectionChanged event for insert or update operations    
        /// - Deleted Item for remove operation.
        /// </summary>
        /// <param name="sender">The RadDataForm</param>
        /// <param name="e">Edit ended event arguments</param>
        private void fileDataForm_EditEnded(object sender, EditEndedEventArgs e)
        {
            if (_caller.IsImportLpz == false)
                this.fileDataForm.CommandButtonsVisibility =
                    DataFormCommandButtonsVisibility.Add | DataFormCommandButtonsVisibility.Delete
                    | DataFormCommandButtonsVisibility.Edit | DataFormCommandButtonsVisibility.Navigation |
                    DataFormCommandButtonsVisibility.Cancel | DataFormCommandButtonsVisibility.Commit;
            _caller.IsUpdating = false;
                       
            if (e.EditAction == EditAction.Commit)
            {
                BackOfficeWizard.RefreshRadDataFormInterface(this.fileDataForm);
            }
            else
            {
                LoadListBoxAssociated();
            }
        }


        /// <summary>
        /// Handles the RadDataForm Deleted Item.
        /// </summary>
        /// <param name="sender">The RadDataForm</param>
        /// <param name="e">Deleted item event arguments</param>
        private void fileDataForm_DeletedItem(object sender, ItemDeletedEventArgs e)
        {
            _caller.IsUpdating = false;
            LoadListBoxAssociated();
        }


        /// <summary>
        /// Handles the RadDataForm Beginning Edit event.
        /// </summary>
        /// <param name="sender">The RadDataForm</param>
        /// <param name="e">Cancel event arguments</param>
        private void fileDataForm_BeginningEdit(object sender, CancelEventArgs e)
        {
            this.fileDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Add | DataFormCommandButtonsVisibility.Edit
                | DataFormCommandButtonsVisibility.Delete | DataFormCommandButtonsVisibility.Cancel | DataFormCommandButtonsVisibility.Commit;
            _caller.IsUpdating = true;
        }


        /// <summary>
        /// Handles the RadDataForm Adding New Item event.
        /// </summary>
        /// <param name="sender">The RadDataForm</param>
        /// <param name="e">Adding new item event arguments</param>
        private void fileDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e)
        {
            _caller.IsUpdating = true;
        }


        /// <summary>
        /// Handles the RadDataForm Deleting Item event.
        /// </summary>
        /// <param name="sender">The RadDataForm</param>
        /// <param name="e">Cancel event arguments</param>
        private void fileDataForm_DeletingItem(object sender, CancelEventArgs e)
        {
            _caller.IsUpdating = true;
        }


        /// <summary>
        /// Handles the current item changes in the RadDataForm.
        /// </summary>
        /// <param name="sender">The RadDataForm</param>
        /// <param name="e">Event arguments</param>
        private void fileDataForm_CurrentItemChanged(object sender, EventArgs e)
        {
            if (this.fileDataForm.CurrentItem == null)
                return;
            
            MagratheaDBDataSet_noRel.FileRow auxRow =
                 ((MagratheaDBDataSet_noRel.FileRow)((System.Data.DataRowView)this.fileDataForm.CurrentItem).Row);

            if (auxRow.RowState != DataRowState.Detached)
            {
                // Disables updating mode to avoid cascade effect
                bool? m_IsUpdating = _caller.IsUpdating;
                _caller.IsUpdating = null;

                
                int selectedId = auxRow.Id;
                listBoxAssociated.SelectedIndex = -1;
                BackOfficeWizard.ChangeListBoxSelection(selectedId, listBoxAssociated, keyAssociated);

                // Restores the updating mode
                _caller.IsUpdating = m_IsUpdating;
            }
        }


        /// <summary>
        /// Handles RadDataForm Loaded event. Used to customize data form. 
        /// </summary>
        /// <param name="sender">the Data Form</param>
        /// <param name="e">Event arguments</param>
        private void fileDataForm_Loaded(object sender, RoutedEventArgs e)
        {
            // if Import Lpz show only navigation controls in data form
            if (_caller.IsImportLpz == true) 
                this.fileDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Navigation;
        }

       
        /// <summary>
        /// Reloads the files tied to the package selected in the combo box.
        /// </summary>
        /// <param name="sender">The package combo box</param>
        /// <param name="e">Selection changed event arguments</param>
        private void packageCombo_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            LoadListBoxAssociated();
        }

        #endregion



        #region IWizardPage Members

        /// <summary>
        /// PageAccess() is a special method used to refresh the page contents.
        /// </summary>
        public void PageAccess()
        {
            // Update packages list on hop back, for deleted packages are an issue.
            LoadComboBoxPackage();
        }


        /// <summary>
        /// Gets the title for this page.
        /// </summary>
        /// <returns>The page title</returns>
        public string GetTitle()
        {
            return ("File");
        }


        /// <summary>
        /// Revert DataForm to first record
        /// </summary>
        public void MoveToFirst()
        {
            BackOfficeWizard.MoveRadDataFormToFirst(this.fileDataForm);
        }


        /// <summary>
        /// Validates all items inside Rad Data Form
        /// </summary>
        public void ValidateAllItems()
        {
            BackOfficeWizard.ValidateAllItems(fileDataForm);
        }
        #endregion
    }
}
