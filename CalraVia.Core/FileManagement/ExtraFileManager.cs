using System.IO;
using System.IO.Compression;
using System.Xml;

namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// Extra archives (.xtz): the files of one dir of a project or device, packed with extra.xml that names the
    /// dir. Like BTUtil's archives they are plain zip files.
    /// </summary>
    public static partial class ExtraFileManager
    {
        private const string ExtraXmlName = "extra.xml";

        /// <summary>Packs the files of the folder into targetFolder/dir.xtz.</summary>
        public static void BuildExtraFile(string extraFolder, string targetFolder, string password, string dir)
        {
            Directory.CreateDirectory(targetFolder);
            string extraFile = Path.Combine(targetFolder, dir + ".xtz");
            if (File.Exists(extraFile))
                File.Delete(extraFile);
            string root = Path.GetFullPath(extraFolder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            using (ZipArchive archive = ZipFile.Open(extraFile, ZipArchiveMode.Create))
            {
                foreach (string file in Directory.GetFiles(root, "*", SearchOption.AllDirectories))
                    archive.CreateEntryFromFile(file, file.Substring(root.Length).Replace(Path.DirectorySeparatorChar, '/'));
                var extraXml = new XmlDocument();
                XmlElement extraElement = extraXml.CreateElement("extra");
                extraElement.SetAttribute("dir", dir);
                extraXml.AppendChild(extraElement);
                using (Stream stream = archive.CreateEntry(ExtraXmlName).Open())
                    extraXml.Save(stream);
            }
        }

        public static ExtraXmlInfo GetExtraXmlInfo(string password, string extraFile)
        {
            using (ZipArchive archive = ZipFile.OpenRead(extraFile))
            {
                ZipArchiveEntry entry = archive.GetEntry(ExtraXmlName);
                if (entry == null)
                    throw new InvalidDataException("No " + ExtraXmlName + " in " + extraFile);
                var doc = new XmlDocument();
                using (Stream stream = entry.Open())
                    doc.Load(stream);
                return new ExtraXmlInfo { Dir = doc.DocumentElement.GetAttribute("dir") };
            }
        }

        public static void GetExtraContent(BTFileInfo extra, string folder, string password)
        {
            GetExtraContent(extra, folder, password, true);
        }

        /// <summary>Unpacks the files of the extra into the folder; a file already there is replaced when asked.</summary>
        public static void GetExtraContent(BTFileInfo extra, string folder, string password, bool overwrite)
        {
            Directory.CreateDirectory(folder);
            using (ZipArchive archive = ZipFile.OpenRead(extra.FullPath))
            {
                foreach (ZipArchiveEntry entry in archive.Entries)
                {
                    if (entry.FullName == ExtraXmlName || string.IsNullOrEmpty(entry.Name))
                        continue;
                    string target = Path.Combine(folder, entry.FullName.Replace('/', Path.DirectorySeparatorChar));
                    if (!overwrite && File.Exists(target))
                        continue;
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    entry.ExtractToFile(target, true);
                }
            }
        }
    }
}
