/*
 * Writes the LPZ archive of one language package. Any file already at the target path is deleted,
 * a new zip is created, and the LOC document that Loc.CreateDocument builds from the same database
 * and package is written as its first entry. Then each file tied to the package is added, taken
 * from the extra-files folder of whichever of the package's firmwares holds it. OldLpz uses the
 * entry name and folder layout defined here when it imports an archive. Errors are logged and
 * returned as false.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.DBManager_WPF;
using CalraVia.GUIMasterCommon;

namespace CalraVia.Data.Backoffice.LocLpz
{
    /// <summary>
    /// The LPZ file of a language package: a zip archive holding the package's LOC file (entry loc.xml) and
    /// the package's files, taken from its extra-files folder (Localization/&lt;firmware id&gt;/&lt;package id&gt;).
    /// </summary>
    public class Lpz
    {
        /// <summary>
        /// OldLpz loads the LOC from an entry of this name and skips it when it moves the other
        /// files, so a new name must be one that both sides use.
        /// </summary>
        internal const string LocEntryName = "loc.xml";

        private readonly MagratheaDBDataSet_noRel _db;
        private readonly int _packageId;
        private readonly string _fileName;

        public Lpz(MagratheaDBDataSet_noRel db, int packageId, string fileName)
        {
            _db = db;
            _packageId = packageId;
            _fileName = fileName;
        }

        /// <summary>The folder of the extra files of a firmware's package.</summary>
        internal static string GetExtraFilesFolder(int firmwareId, int packageId)
        {
            // Two nested Combine calls give two folder levels. For firmware 3 and package 12 the
            // result is LocalizationFolder\3\12.
            return Path.Combine(Path.Combine(AppFolderManager.LocalizationFolder, firmwareId.ToString()), packageId.ToString());
        }

        public bool CreateLpz()
        {
            try
            {
                // ZipArchiveMode.Create opens the file as a new file and fails if it already
                // exists, so any earlier archive must be removed first.
                if (System.IO.File.Exists(_fileName))
                    System.IO.File.Delete(_fileName);
                using (ZipArchive archive = ZipFile.Open(_fileName, ZipArchiveMode.Create))
                {
                    // The Loc gets no file name because only CreateDocument is called, and its
                    // output goes straight into the entry stream. The entry stream is closed
                    // before any other entry is added, which Create mode requires.
                    using (Stream stream = archive.CreateEntry(LocEntryName).Open())
                        new Loc(_db, _packageId, null).CreateDocument().Save(stream);

                    // The firmware ids are copied into an array once, so the query is not run
                    // again for every file.
                    int[] firmwareIds = _db.FirmwarePackage.Current.Where(a => a.PackageId == _packageId).Select(a => a.FirmwareId).ToArray();
                    foreach (MagratheaDBDataSet_noRel.FileRow file in _db.GetFilesTiedToPackage(_packageId))
                    {
                        // The first firmware folder that holds the file wins, in FirmwarePackage
                        // order. If the package is tied to firmwares 3 and 5 and the file exists
                        // only under 5, the path under 5 is used.
                        string path = firmwareIds.Select(f => Path.Combine(GetExtraFilesFolder(f, _packageId), file.Filename))
                            .FirstOrDefault(System.IO.File.Exists);
                        // A file found in no firmware folder, or a package with no firmware at
                        // all, gives null here, and that file is left out of the archive without
                        // notice.
                        if (path != null)
                            archive.CreateEntryFromFile(path, file.Filename);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                Log.log.LogException("[Lpz][CreateLpz]", ex);
                return false;
            }
        }
    }
}
