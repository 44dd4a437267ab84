/*
 * Describes one default extra read from XML: a dir attribute plus the texts of the projectXPath
 * and extraFolder children.
 */
using System.Xml;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal class DefaultExtraItem
    {
        public string Dir { get; set; }
        public string ProjectXPath { get; set; }
        public string ExtraFolder { get; set; }

        public static DefaultExtraItem FromXml(XmlNode n)
        {
            // A missing dir attribute or a missing child element makes this throw
            // NullReferenceException.
            return new DefaultExtraItem()
            {
                Dir = n.Attributes["dir"].Value,
                ProjectXPath = n.SelectSingleNode("projectXPath").InnerText,
                ExtraFolder = n.SelectSingleNode("extraFolder").InnerText
            };
        }
    }
}
