using System.Collections.Specialized;
using System.Xml;

namespace CalraVia.SdcComponent
{
    /// <summary>
    /// The configuration of one SDC component: the attributes of its element under the SDC
    /// XML's &lt;items&gt; (for example &lt;BTTree id="1" xmlfilename="tree.xml"/&gt;).
    /// </summary>
    public class SDCComponentConfiguration
    {
        public SDCComponentConfiguration(XmlNode node)
        {
            Attributes = new StringDictionary();
            foreach (XmlAttribute attribute in node.Attributes)
                Attributes[attribute.Name] = attribute.Value;
        }

        /// <summary>Attribute values by name; null for an attribute that the element lacks.</summary>
        public StringDictionary Attributes { get; private set; }
    }
}
