using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Xml;

namespace CalraVia.GUI.Template.v2
{
    /// <summary>How much of its work a component logs.</summary>
    public enum LogComponentLevels
    {
        None,
        Error,
        Info,
        Debug
    }

    public partial class BTThemeParser
    {
        private const string ThemeXmlFileName = "theme.xml";
        private string _themeFolder;
        private readonly Dictionary<string, Color> _nodeColors = new Dictionary<string, Color>();

        /// <summary>The name of the Telerik theme that the theme's theme.xml names (telerikTheme attribute of its root); null without one.</summary>
        public string GetTelerikApplicationTheme { get; private set; }

        /// <summary>
        /// The parser of the application's theme: the theme archive of the program's folder, unpacked into the
        /// resources folder. An archive without theme.xml is a blank theme. theme.xml names the colour of the tree
        /// nodes of each class: &lt;treeNode class="NodeNotValid" color="Red"/&gt; (an HTML colour or a colour name).
        /// </summary>
        public static BTThemeParser CreateInstance(string applicationName, string logFolder, string themeZipFileName,
            string themeZipFolder, string resourcesFolder, short logLevel, LogComponentLevels logComponentLevel)
        {
            var parser = new BTThemeParser { _themeFolder = Path.Combine(resourcesFolder, Path.GetFileNameWithoutExtension(themeZipFileName)) };
            if (Directory.Exists(parser._themeFolder))
                Directory.Delete(parser._themeFolder, true);
            Directory.CreateDirectory(parser._themeFolder);
            ZipFile.ExtractToDirectory(Path.Combine(themeZipFolder, themeZipFileName), parser._themeFolder);
            string themeXml = Path.Combine(parser._themeFolder, ThemeXmlFileName);
            if (File.Exists(themeXml))
            {
                var doc = new XmlDocument();
                doc.Load(themeXml);
                XmlAttribute telerikTheme = doc.DocumentElement.Attributes["telerikTheme"];
                parser.GetTelerikApplicationTheme = telerikTheme == null ? null : telerikTheme.Value;
                foreach (XmlElement treeNode in doc.DocumentElement.SelectNodes("treeNode"))
                    parser._nodeColors[treeNode.GetAttribute("class")] = ColorTranslator.FromHtml(treeNode.GetAttribute("color"));
            }
            return parser;
        }

        /// <summary>Removes the unpacked theme.</summary>
        public void Dispose()
        {
            if (_themeFolder != null && Directory.Exists(_themeFolder))
                Directory.Delete(_themeFolder, true);
        }
    }
}
