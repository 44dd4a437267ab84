using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// The definition of a device's screen for the GUI master: an SDC XML and the configuration files of its
    /// components, which the SDC loads from the folder where they are saved.
    /// </summary>
    public partial class GUIMasterData
    {
        private readonly XmlDocument _document;

        public GUIMasterData(XmlDocument document)
        {
            _document = document;
            ComponentFiles = new Dictionary<string, XmlDocument>();
        }

        /// <summary>The components' configuration files by file name.</summary>
        public Dictionary<string, XmlDocument> ComponentFiles { get; private set; }

        /// <summary>The configuration of the screen: an SDCMainConfiguration when the document is an SDC XML.</summary>
        public object GetMainConfiguration()
        {
            return _document.DocumentElement != null && _document.DocumentElement.Name == "sdc"
                ? new SDCMainConfiguration(_document) : null;
        }

        public void Save(string folder, string fileName)
        {
            Directory.CreateDirectory(folder);
            _document.Save(Path.Combine(folder, fileName));
            foreach (KeyValuePair<string, XmlDocument> file in ComponentFiles)
                file.Value.Save(Path.Combine(folder, file.Key));
        }
    }
}
