using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Reflection;
using System.Xml;

namespace CalraVia.Core.Utils
{
    public static partial class BTUtil
    {
        private const string ProjectValidityAttribute = "isValid";

        /// <summary>Deletes the file; a missing file or a failure is no error.</summary>
        public static void SafeDeleteFile(string path)
        {
            try
            {
                if (File.Exists(path))
                {
                    File.SetAttributes(path, FileAttributes.Normal);
                    File.Delete(path);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>Writes the stream into the file, replacing it.</summary>
        public static void Copy(Stream source, string fileName)
        {
            using (FileStream target = File.Create(fileName))
                source.CopyTo(target);
        }

        /// <summary>Copies the files of the folder that fit the pattern into the target folder.</summary>
        public static void CopyFiles(string sourceFolder, string targetFolder, string searchPattern)
        {
            Directory.CreateDirectory(targetFolder);
            foreach (string file in Directory.GetFiles(sourceFolder, searchPattern))
                File.Copy(file, Path.Combine(targetFolder, Path.GetFileName(file)), true);
        }

        /// <summary>Writes the files of the folder (and of its subfolders) that fit the pattern into a new zip archive, under their paths in the folder.</summary>
        public static void Zip(string zipFile, string password, string folder, string searchPattern)
        {
            SafeDeleteFile(zipFile);
            string root = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            var files = new List<KeyValuePair<string, string>>();
            foreach (string file in Directory.GetFiles(root, searchPattern, SearchOption.AllDirectories))
                files.Add(new KeyValuePair<string, string>(Path.GetFullPath(file).Substring(root.Length).Replace(Path.DirectorySeparatorChar, '/'), file));
            WriteZip(zipFile, password, files);
        }

        /// <summary>Marks the project XML valid or not, on its root element.</summary>
        public static void SetProjectValidity(XmlDocument projectXml, bool isValid)
        {
            XmlElement root = projectXml.DocumentElement;
            root.SetAttribute(ProjectValidityAttribute, isValid.ToString().ToLowerInvariant());
        }

        /// <summary>The validity written on the project XML; null when it was never written.</summary>
        public static bool? GetProjectValidity(XmlDocument projectXml)
        {
            XmlElement root = projectXml == null ? null : projectXml.DocumentElement;
            bool value;
            if (root == null || !bool.TryParse(root.GetAttribute(ProjectValidityAttribute), out value))
                return null;
            return value;
        }

        /// <summary>Loads an assembly that was not found beside the program from the first of the folders that holds it.</summary>
        public static Assembly ResolveAssembly(object sender, ResolveEventArgs args, List<string> locations)
        {
            string fileName = new AssemblyName(args.Name).Name + ".dll";
            foreach (string location in locations)
            {
                string path = Path.Combine(location, fileName);
                if (File.Exists(path))
                    return Assembly.LoadFrom(path);
            }
            return null;
        }
    }
}
