using System.Xml.Linq;

namespace CalraVia.XmlChecker.Controls
{
    /// <summary>A condition on an XML document (a project XML).</summary>
    public abstract class BaseControl
    {
        /// <summary>True when the document meets the condition.</summary>
        public abstract bool Check(XDocument document);
    }
}
