using System;
using System.IO;
using System.IO.Compression;
using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.DBManager_WPF;

namespace CalraVia.Data.Backoffice.LocLpz
{
    /// <summary>
    /// An LPZ file made before the database held its package, to import: LoadOldLpzFile unpacks it into a
    /// temporary folder and reads its LOC file (oldLoc); MoveExtraFiles moves its other files to the extra-files
    /// folder of the firmware and package that the import gives them.
    /// </summary>
    internal class OldLpz
    {
        private readonly MagratheaDBDataSet_noRel _db;
        private string _folder;

        internal Loc oldLoc;

        public OldLpz(MagratheaDBDataSet_noRel db)
        {
            _db = db;
        }

        /// <summary>The file to import; when empty, LoadOldLpzFile asks for it.</summary>
        public string LpzFileFullPath { get; set; }

        public bool LoadOldLpzFile()
        {
            if (string.IsNullOrEmpty(LpzFileFullPath))
                LpzFileFullPath = AskLpzFile();
            if (string.IsNullOrEmpty(LpzFileFullPath))
                return false;
            try
            {
                _folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                ZipFile.ExtractToDirectory(LpzFileFullPath, _folder);
                oldLoc = Loc.Load(Path.Combine(_folder, Lpz.LocEntryName));
                return true;
            }
            catch (Exception ex)
            {
                Log.log.LogException("[OldLpz][LoadOldLpzFile] " + LpzFileFullPath, ex);
                return false;
            }
        }

        private static string AskLpzFile()
        {
            Microsoft.Win32.OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog();
            dialog.DefaultExt = ".lpz";
            dialog.Filter = "Lpz file (.lpz)|*.lpz|All files|*.*";
            return dialog.ShowDialog() == true ? dialog.FileName : null;
        }

        /// <summary>Moves the files of the LPZ, but its LOC file, to the package's extra-files folder; returns that folder.</summary>
        public string MoveExtraFiles(int firmwareId, int packageId)
        {
            string target = Lpz.GetExtraFilesFolder(firmwareId, packageId);
            Directory.CreateDirectory(target);
            foreach (string file in Directory.GetFiles(_folder))
            {
                if (Path.GetFileName(file) == Lpz.LocEntryName)
                    continue;
                string destination = Path.Combine(target, Path.GetFileName(file));
                if (System.IO.File.Exists(destination))
                    System.IO.File.Delete(destination);
                System.IO.File.Move(file, destination);
            }
            return target;
        }
    }
}
