/*
 * Turns the controls/control children of an XML element into a RuleControls holding one XPath
 * condition each, in document order. An element without them yields an empty RuleControls.
 */
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.XmlChecker.Controls;

namespace CalraVia.XmlChecker.Parser
{
    /// <summary>
    /// Reads the conditions of an element: its children &lt;controls&gt;&lt;control xpath="…"/&gt;&lt;/controls&gt;.
    /// </summary>
    public static class ControlParser
    {
        public static RuleControls ParseControls(XmlNode node)
        {
            RuleControls controls = new RuleControls();
            foreach (XmlNode controlNode in node.SelectNodes("controls/control"))
            {
                XmlAttribute xpath = controlNode.Attributes["xpath"];
                // A missing or blank xpath stops the whole parse with BTException. A valid value
                // is stored untrimmed.
                if (xpath == null || xpath.Value.Trim().Length == 0)
                    throw new BTException(string.Format("Attribute 'xpath' mandatory in {0}", controlNode.OuterXml));
                controls.Add(new XPathControl(xpath.Value));
            }
            return controls;
        }
    }
}
