using System.IO;
using System.Xml;

namespace CalraVia.Core.SDCCore
{
    /// <summary>The definition of a device's screen for the GUI master: an SDC XML, which the SDC loads from where it is saved.</summary>
    public partial class GUIMasterData
    {
        private readonly XmlDocument _document;

        public GUIMasterData(XmlDocument document)
        {
            _document = document;
        }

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
        }
    }
}
