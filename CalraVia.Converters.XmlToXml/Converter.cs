using System.IO;
using System.Xml.Xsl;
using CalraVia.Core.Resources;

namespace CalraVia.Converters.XmlToXml
{
    /// <summary>
    /// Converts a configuration XML in place by its conversion rules, an XSLT stylesheet;
    /// the converted file is written in the temp folder first.
    /// </summary>
    public class Converter
    {
        private string _xmlPath;
        private string _tmpFolder;
        private string _rulesPath;
        private BTResourceManager _rm;

        public void Init(string xmlPath, string tmpFolder, string rulesPath, BTResourceManager rm)
        {
            _xmlPath = xmlPath;
            _tmpFolder = tmpFolder;
            _rulesPath = rulesPath;
            _rm = rm;
        }

        /// <summary>True if there are rules to convert the file with.</summary>
        public bool Control()
        {
            return !string.IsNullOrEmpty(_rulesPath) && File.Exists(_rulesPath) && File.Exists(_xmlPath);
        }

        public void Convert()
        {
            XslCompiledTransform rules = new XslCompiledTransform();
            rules.Load(_rulesPath);
            Directory.CreateDirectory(_tmpFolder);
            string converted = Path.Combine(_tmpFolder, Path.GetFileName(_xmlPath));
            rules.Transform(_xmlPath, converted);
            File.Copy(converted, _xmlPath, true);
        }
    }
}
