using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Zip archives of the plant exchange files (.mhz). The archives are plain zip files: the callers pass an empty password.
    /// </summary>
    public static partial class BTUtil
    {
        /// <summary>Writes the files into a new zip archive, each under its own file name.</summary>
        public static void Zip(string zipFile, string password, List<string> files)
        {
            using (ZipArchive archive = ZipFile.Open(zipFile, ZipArchiveMode.Create))
            {
                foreach (string file in files)
                    archive.CreateEntryFromFile(file, Path.GetFileName(file));
            }
        }

        /// <summary>Extracts every entry of the zip archive into the folder, replacing files of the same name.</summary>
        public static void UnzipAll(string zipFile, string password, string folder)
        {
            using (ZipArchive archive = ZipFile.OpenRead(zipFile))
            {
                foreach (ZipArchiveEntry entry in archive.Entries)
                {
                    string target = Path.Combine(folder, entry.FullName);
                    if (string.IsNullOrEmpty(entry.Name))
                    {
                        Directory.CreateDirectory(target);
                        continue;
                    }
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    entry.ExtractToFile(target, true);
                }
            }
        }
    }
}
