using System.IO;
using System.Collections.Generic;
using CalraVia.Core.Utils;
using System.Xml;

namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// Extra archives (.xtz): the files of one dir of a project or device, packed with extra.xml that names the
    /// dir. Like BTUtil's archives they are protected by the password that the caller passes.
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
            var files = new List<KeyValuePair<string, string>>();
            foreach (string file in Directory.GetFiles(root, "*", SearchOption.AllDirectories))
                files.Add(new KeyValuePair<string, string>(file.Substring(root.Length).Replace(Path.DirectorySeparatorChar, '/'), file));
            var extraXml = new XmlDocument();
            XmlElement extraElement = extraXml.CreateElement("extra");
            extraElement.SetAttribute("dir", dir);
            extraXml.AppendChild(extraElement);
            BTUtil.WriteZip(extraFile, password, files, ExtraXmlName, extraXml.Save);
        }

        public static ExtraXmlInfo GetExtraXmlInfo(string password, string extraFile)
        {
            var doc = new XmlDocument();
            BTUtil.ReadZip(extraFile, password, (entry, stream) => { if (entry.Name == ExtraXmlName) doc.Load(stream); });
            if (doc.DocumentElement == null)
                throw new InvalidDataException("No " + ExtraXmlName + " in " + extraFile);
            return new ExtraXmlInfo { Dir = doc.DocumentElement.GetAttribute("dir") };
        }

        public static void GetExtraContent(BTFileInfo extra, string folder, string password)
        {
            GetExtraContent(extra, folder, password, true);
        }

        /// <summary>Unpacks the files of the extra into the folder; a file already there is replaced when asked.</summary>
        public static void GetExtraContent(BTFileInfo extra, string folder, string password, bool overwrite)
        {
            Directory.CreateDirectory(folder);
            BTUtil.ReadZip(extra.FullPath, password, (entry, stream) =>
            {
                string target = Path.Combine(folder, entry.Name.Replace('/', Path.DirectorySeparatorChar));
                if (entry.Name != ExtraXmlName && (overwrite || !File.Exists(target)))
                    BTUtil.ExtractZipEntry(stream, target);
            });
        }
    }
}
