/*
 * Holds the plant's file-side state: the .mhz file name and a set of ProjectStatus flags. It moves
 * the plant database between the working folder and a password-protected zip archive. Each change
 * to the name or status raises the matching event, which NoDeviceDefPlantDataFlowHelper relays.
 * Saving may ask for confirmation and a destination, raises PlantSaving, zips "{guid}.db", raises
 * PlantSaved, then records the name and Saved status. Opening unzips into a folder supplied by the
 * caller and takes the Guid from the one extracted file.
 */
namespace CalraVia.GUIDirector.DataFlow
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using GUIMasterCommon;
    using Managers;
    using CalraVia.Core.Utils;
    using Localization;

    using CalraVia.Core.Exceptions;
    using UpdateChecker;
    using System.IO;


    internal class NoDeviceDefPlantFileManager
    {
        #region Events

        internal event EventHandler PlantSaving;
        internal event EventHandler PlantSaved;
        internal event PlantFileStatusChangedEventHandler PlantFileStatusChanged;
        internal event PlantFileNameChangedEventHandler PlantFileNameChanged;

        #endregion

        #region Proprieta' private

        /// <summary>
        /// Working folder holding the plant database files, fixed in the constructor and used as
        /// the copy source when saving.
        /// </summary>
        private readonly string _tempFolder;
        /// <summary>
        /// NotSaved and Saved are assigned outright, while Modified is OR-ed on top. An edited
        /// saved plant is therefore Saved|Modified, and an edited new one NotSaved|Modified.
        /// </summary>
        private ProjectStatus _plantStatus;
        /// <summary>
        /// Either the full archive path or the localized "plantNotSaved" text.
        /// </summary>
        private string _fileName;

        #endregion

        #region Metodi pubblici

        internal NoDeviceDefPlantFileManager(string tempFolder)
        {
            _tempFolder = tempFolder;
        }

        internal string FileName { get { return _fileName; } }

        internal void CleanDBFolder()
        {
            BTUtil.SafeDeleteDirectory(_tempFolder);
        }

        /// <summary>
        /// Richiama le operazioni di pulizzia e ripristino dello stato del filemanager.
        /// </summary>
        internal void NewPlant()
        {
            // Status is set before the name, so listeners get the status event first and then the
            // name event.
            SetNotSavedPlantStatus();
            ResetFileName();
        }

        internal void ResetFileName()
        {
            _fileName = Localize.GetString("plantNotSaved");
            RaisePlantFileNameChanged();
        }

        internal void ResetFileNameWithChecks()
        {
            // Tests only the NotSaved bit. Example: NotSaved|Modified gets its name re-localized,
            // while Saved|Modified keeps its path.
            if ((_plantStatus & ProjectStatus.NotSaved) == ProjectStatus.NotSaved)
            {
                ResetFileName();
            }
        }
        

        internal void SetNotSavedPlantStatus()
        {
            _plantStatus = ProjectStatus.NotSaved;
            RaisePlantFileStatusChanged();
        }

        internal void SetModifiedPlantStatus()
        {
            // OR keeps the existing Saved or NotSaved bit and raises the event even if Modified
            // was already set.
            _plantStatus |= ProjectStatus.Modified;
            RaisePlantFileStatusChanged();

        }

        internal void SetFileName(string fileName)
        {
            _fileName = fileName;
            RaisePlantFileNameChanged();
        }

        internal void SetSavedPlantStatus()
        {
            // Plain assignment drops the Modified bit.
            _plantStatus = ProjectStatus.Saved;

            RaisePlantFileStatusChanged();
        }

        /// <summary>
        /// Returns true only after the archive is written. Cancel and No return false with the
        /// matching out flag set. Any exception is swallowed and returns false with both flags
        /// false, and the cursor is restored in the finally.
        /// </summary>
        internal bool SavePlant(string projectName, Control sender, bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo, Guid guid)
        {
            dialogResponseIsCancel = false;
            dialogResponseIsNo = false;

            try
            {
                string destFileName = IsSaved() ? FileName : projectName;

                if (isConfirmAsked)
                {
                    // A saved plant is named in the message by its quoted file name only, so
                    // C:\p\a.mhz shows as "a.mhz"; otherwise projectName is used as given.
                    string confirmationFile = IsSaved() ? string.Format("\"{0}\"", Path.GetFileName(FileName)) : projectName;
                    MessageBoxResult result = System.Windows.MessageBox.Show(
                                Localize.GetString("confirmMessage", confirmationFile),  //"Exit without saving changes to new.mhz ?",
                                AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                                MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation);

                    // Yes or OK proceed, Cancel and No stop. Any other result matches no case and
                    // also proceeds.
                    switch (result)
                    {
                        case MessageBoxResult.OK:
                        case MessageBoxResult.Yes:
                            break;

                        case MessageBoxResult.Cancel:
                            dialogResponseIsCancel = true;
                            return false;

                        case MessageBoxResult.No:
                            dialogResponseIsNo = true;
                            return false;
                    }
                }

                // The destination dialog appears for a never-saved plant or for save-as. Otherwise
                // the existing archive path is overwritten without asking.
                if (!IsSaved() || isSaveAs)
                {
                    string fileName = DialogsManager.SavePlant(destFileName, out dialogResponseIsCancel);
                    if (dialogResponseIsCancel)
                    {
                        return false;
                    }
                    destFileName = fileName;
                }

                sender.Cursor = Cursors.Wait;

                // Salvataggio impianto
                if (PlantSaving != null)
                {
                    // PlantSaving and PlantSaved are raised with null EventArgs, which the helper
                    // passes on unchanged.
                    PlantSaving(this, null);
                }

                SavePlant(destFileName, guid);

                if (PlantSaved != null)
                {
                    PlantSaved(this, null);
                }

                // Name and status change only after the archive is written; an exception above
                // leaves both as they were.
                SetFileName(destFileName);
                SetSavedPlantStatus();
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                sender.Cursor = null;
            }
        }

       

        /// <summary>
        /// Copies only "{guid}.db" into a new temporary folder, zips everything in that folder to
        /// the destination, and deletes the temporary folder in the finally. Other files in the
        /// working folder are not archived.
        /// </summary>
        private void SavePlant(string plantFileName, Guid guid)
        {
            string zipFolder = AppFolderManager.CreateMyTempFolderName();

            try
            {
                BTUtil.CreateFolder(zipFolder);

                BTUtil.CopyFiles(_tempFolder, zipFolder, string.Format("{0}.db", guid));

                // Crea il file .mhz.
                BTUtil.Zip(plantFileName, "<plant-archive-password>", zipFolder, "*.*");
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(zipFolder);
            }
        }

        /// <summary>
        /// On cancel it returns false with guid Guid.Empty and fileName empty. The archive must
        /// hold exactly one file whose name, without extension, parses as a Guid.
        /// </summary>
        internal bool OpenPlant(string projectName, Control sender, string extractFolder, out bool dialogResponseIsCancel, out Guid guid, out string fileName)
        {
            guid = Guid.Empty;
            fileName = string.Empty;

            // Apre la dialog per la ricerca dell'impianto.
            string sourcePlantFileName = DialogsManager.OpenPlant(out dialogResponseIsCancel);
            if (dialogResponseIsCancel)
            {
                return false;
            }
            fileName = sourcePlantFileName;

            // Estrae l'impianto.
            try
            {
                BTUtil.CreateFolder(extractFolder);
                BTUtil.UnzipAll(fileName, "<plant-archive-password>", extractFolder);
                string[] files = Directory.GetFiles(extractFolder);
                if (files.Length != 1)
                {
                    throw new System.Exception();
                }
                guid = new Guid(Path.GetFileNameWithoutExtension(files[0]));
                return true;
            }
            catch (Exception ex)
            {
                // A BTException passes through as it is. Any other failure, such as a bad unzip, a
                // wrong file count or an unparsable Guid, becomes a BTException with the localized
                // corrupted-plant message formatted with the file name.
                if (ex is BTException)
                {
                    throw;
                }
                throw new BTException(string.Format(Localize.GetString("err.plantCorrupted"), fileName));

            }

        }

        private void RaisePlantFileNameChanged()
        {
            if (PlantFileNameChanged != null)
                PlantFileNameChanged(FileName);
        }

        private void RaisePlantFileStatusChanged()
        {
            if (PlantFileStatusChanged != null)
                PlantFileStatusChanged(_plantStatus);
        }

        internal bool IsModified()
        {
            // True whenever the Modified bit is present, regardless of the Saved or NotSaved bit.
            return ((_plantStatus & ProjectStatus.Modified) == ProjectStatus.Modified);
        }

        internal bool IsSaved()
        {
            return ((_plantStatus & ProjectStatus.Saved) == ProjectStatus.Saved);
        }

        internal void Dispose()
        {
            
        }
        #endregion
    }
}
