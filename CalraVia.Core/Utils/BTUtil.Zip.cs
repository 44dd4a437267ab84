using System.Collections.Generic;
using System.IO;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Zip archives of plants, projects and the plant exchange files (.mhz), protected by the password that the caller passes.
    /// </summary>
    public static partial class BTUtil
    {
        /// <summary>Writes the files into a new zip archive, each under its own file name.</summary>
        public static void Zip(string zipFile, string password, List<string> files)
        {
            WriteZip(zipFile, password, files.ConvertAll(file => new KeyValuePair<string, string>(Path.GetFileName(file), file)));
        }

        /// <summary>Extracts every entry of the zip archive into the folder, replacing files of the same name.</summary>
        public static void UnzipAll(string zipFile, string password, string folder)
        {
            Directory.CreateDirectory(folder);
            ReadZip(zipFile, password, (entry, stream) => ExtractZipEntry(stream, Path.Combine(folder, entry.Name)));
        }
    }
}
