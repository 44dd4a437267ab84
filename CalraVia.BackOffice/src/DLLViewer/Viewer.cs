/*
 * Lists the .dll and .exe files in the application's base folder in a three-column ListView of
 * name, version and file name, read from each file's assembly metadata.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Controls;
using System.Windows.Data;

namespace CalraVia.BackOffice.DLLViewer
{
    /// <summary>
    /// The back office's modules viewer: the program's modules (the .dll and .exe files of its folder)
    /// with their assembly name and version.
    /// </summary>
    public class Viewer : UserControl
    {
        public Viewer()
        {
            GridView columns = new GridView();
            foreach (string property in new[] { "Name", "Version", "File" })
                columns.Columns.Add(new GridViewColumn { Header = property, DisplayMemberBinding = new Binding(property) });
            Content = new ListView { View = columns, ItemsSource = GetModules(AppDomain.CurrentDomain.BaseDirectory) };
        }

        internal static object[] GetModules(string folder)
        {
            // Only the top level of the folder is searched, the extension test ignores case, and
            // files are sorted by full path.
            return Directory.GetFiles(folder).Where(f => f.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || f.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                .OrderBy(f => f).Select(f =>
                {
                    AssemblyName name = null;
                    try { name = AssemblyName.GetAssemblyName(f); }
                    catch (BadImageFormatException) { }
                    return (object)new { Name = name == null ? string.Empty : name.Name, Version = name == null ? string.Empty : name.Version.ToString(), File = Path.GetFileName(f) };
                }).ToArray();
        }
    }
}
