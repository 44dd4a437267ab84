using System;
using System.Globalization;
using System.Xml;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Reads typed attribute values of configuration XML elements.
    /// </summary>
    public partial class XmlPropertiesFileParser
    {
        /// <summary>
        /// The attribute's value converted to T; the default if the node lacks the attribute or its
        /// value does not convert.
        /// </summary>
        public static T GetAttributeValueFromXMLNode<T>(XmlNode node, string attributeName, T defaultValue)
        {
            XmlAttribute attribute = node == null || node.Attributes == null ? null : node.Attributes[attributeName];
            if (attribute == null)
                return defaultValue;
            try
            {
                return (T)Convert.ChangeType(attribute.Value, typeof(T), CultureInfo.InvariantCulture);
            }
            catch (Exception)
            {
                return defaultValue;
            }
        }
    }

    /// <summary>The attribute reader of XmlPropertiesFileParser as an extension of XmlNode.</summary>
    public static class XmlPropertiesFileParserExtensions
    {
        public static T GetAttributeValueFromXMLNode<T>(this XmlNode node, string attributeName, T defaultValue)
        {
            return XmlPropertiesFileParser.GetAttributeValueFromXMLNode(node, attributeName, defaultValue);
        }
    }
}
