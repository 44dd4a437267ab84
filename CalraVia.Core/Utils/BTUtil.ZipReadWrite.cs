using System.Collections.Generic;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// The password-protected zip archives of plants, projects and extras: the served SharpZipLib does the archive
    /// work. An empty password writes a plain archive; a wrong one refuses to read an entry.
    /// </summary>
    public static partial class BTUtil
    {
        /// <summary>Writes a new archive of the files (entry name, then the file's path) and, when given, one entry of that name written by the action.</summary>
        internal static void WriteZip(string zipFile, string password, IEnumerable<KeyValuePair<string, string>> files, string contentName = null, System.Action<Stream> content = null)
        {
            using (var zip = new ZipOutputStream(File.Create(zipFile)))
            {
                zip.Password = string.IsNullOrEmpty(password) ? null : password;
                foreach (KeyValuePair<string, string> file in files)
                {
                    zip.PutNextEntry(new ZipEntry(file.Key));
                    using (Stream source = File.OpenRead(file.Value))
                        source.CopyTo(zip);
                }
                if (content != null)
                {
                    zip.PutNextEntry(new ZipEntry(contentName));
                    content(zip);
                }
            }
        }

        /// <summary>Hands each file entry of the archive, with the stream of its content, to the action.</summary>
        internal static void ReadZip(string zipFile, string password, System.Action<ZipEntry, Stream> read)
        {
            using (var zip = new ZipFile(zipFile))
            {
                zip.Password = string.IsNullOrEmpty(password) ? null : password;
                foreach (ZipEntry entry in zip)
                {
                    if (!entry.IsFile)
                        continue;
                    using (Stream stream = zip.GetInputStream(entry))
                        read(entry, stream);
                }
            }
        }

        internal static void ExtractZipEntry(Stream stream, string target)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            using (Stream file = File.Create(target))
                stream.CopyTo(file);
        }
    }
}
