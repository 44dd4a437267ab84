using System.IO;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// File and folder helpers of the framework.
    /// </summary>
    public static partial class BTUtil
    {
        /// <summary>How ClearFolder treats files that are read-only.</summary>
        public enum DeleteOptions
        {
            /// <summary>Read-only files stay.</summary>
            SkipReadOnlyFiles,
            /// <summary>Read-only files are deleted too.</summary>
            DeleteReadActiveFiles,
            /// <summary>Only the files are deleted (read-only ones too): the folder and its subfolders stay.</summary>
            OnlyFiles
        }

        /// <summary>Creates the folder (and its parents) if it does not exist.</summary>
        public static void CreateFolder(string path)
        {
            Directory.CreateDirectory(path);
        }

        /// <summary>Deletes the folder with all it holds; a missing folder is no error.</summary>
        public static void ClearFolder(string path, DeleteOptions options)
        {
            if (!Directory.Exists(path))
                return;
            foreach (string file in Directory.GetFiles(path, "*", SearchOption.AllDirectories))
            {
                FileAttributes attributes = File.GetAttributes(file);
                if ((attributes & FileAttributes.ReadOnly) != 0)
                {
                    if (options == DeleteOptions.SkipReadOnlyFiles)
                        continue;
                    File.SetAttributes(file, attributes & ~FileAttributes.ReadOnly);
                }
                File.Delete(file);
            }
            if (options == DeleteOptions.OnlyFiles)
                return;
            foreach (string dir in Directory.GetDirectories(path, "*", SearchOption.AllDirectories))
                if (Directory.Exists(dir) && Directory.GetFiles(dir, "*", SearchOption.AllDirectories).Length == 0)
                    Directory.Delete(dir, true);
            if (Directory.GetFileSystemEntries(path).Length == 0)
                Directory.Delete(path);
        }

        /// <summary>Copies the content of sourceFolder into destFolder, subfolders included.</summary>
        public static void CopyFolder(string sourceFolder, string destFolder)
        {
            Directory.CreateDirectory(destFolder);
            foreach (string dir in Directory.GetDirectories(sourceFolder, "*", SearchOption.AllDirectories))
                Directory.CreateDirectory(Path.Combine(destFolder, dir.Substring(sourceFolder.Length).TrimStart(Path.DirectorySeparatorChar)));
            foreach (string file in Directory.GetFiles(sourceFolder, "*", SearchOption.AllDirectories))
                File.Copy(file, Path.Combine(destFolder, file.Substring(sourceFolder.Length).TrimStart(Path.DirectorySeparatorChar)), true);
        }
    }
}
