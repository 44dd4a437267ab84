/*
 * Loads an XML file into a shared cache, once per full path, and answers XPath queries on it:
 * whether a node exists, a node's text with or without a default, a Boolean, a typed attribute,
 * and the attribute values of a node's children. GetAppParamsParserInstance is the cached way in,
 * while the public constructor loads a new copy on every call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Reads the product definition appParams.xml: values of nodes found by XPath.
    /// </summary>
    public partial class XmlPropertiesFileParser
    {
        public const string AppParamsFileName = "appParams.xml";

        private static readonly Dictionary<string, XmlPropertiesFileParser> _instances = new Dictionary<string, XmlPropertiesFileParser>();
        private static readonly object _lock = new object();

        public XmlDocument XmlDocument { get; private set; }

        public XmlPropertiesFileParser(string xmlFile)
        {
            XmlDocument = new XmlDocument();
            XmlDocument.Load(xmlFile);
        }

        /// <summary>The parser of the appParams.xml that lies in the folder, read once.</summary>
        public static XmlPropertiesFileParser GetAppParamsParserInstance(string folder)
        {
            // The full path is the cache key, so relative and absolute forms of the same folder
            // share one parser. A file that fails to load is not cached and throws again on the
            // next call.
            string file = Path.GetFullPath(Path.Combine(folder, AppParamsFileName));
            // The lock makes the lookup and the add one step, so two calls here cannot both load
            // the same file.
            lock (_lock)
            {
                XmlPropertiesFileParser parser;
                if (!_instances.TryGetValue(file, out parser))
                {
                    parser = new XmlPropertiesFileParser(file);
                    _instances.Add(file, parser);
                }
                return parser;
            }
        }

        public bool ExistNode(string xPath)
        {
            return XmlDocument.SelectSingleNode(xPath) != null;
        }

        /// <summary>The node's text; an error if the node is missing.</summary>
        public string GetProperty(string xPath)
        {
            XmlNode node = XmlDocument.SelectSingleNode(xPath);
            if (node == null)
                throw new ArgumentException("Missing node " + xPath + " in " + AppParamsFileName);
            return node.InnerText;
        }

        public string GetProperty(string xPath, string defaultValue)
        {
            XmlNode node = XmlDocument.SelectSingleNode(xPath);
            return node == null ? defaultValue : node.InnerText;
        }

        public bool GetBoolProperty(string xPath)
        {
            // The text is trimmed, then bool.Parse accepts "true" or "false" in any case. Other
            // text throws, and so does a missing node, through GetProperty.
            return bool.Parse(GetProperty(xPath).Trim());
        }

        public T GetNodeAttribute<T>(string xPath, string attributeName, T defaultValue)
        {
            return GetAttributeValueFromXMLNode(XmlDocument.SelectSingleNode(xPath), attributeName, defaultValue);
        }

        /// <summary>The values of the attribute on the children of the node that have it.</summary>
        public string[] GetNodeChildrenAttributeValueList(string xPath, string attributeName)
        {
            var values = new List<string>();
            XmlNode node = XmlDocument.SelectSingleNode(xPath);
            // A missing node gives an empty array, and children without the attribute, such as
            // text or comment nodes, are skipped.
            if (node != null)
                foreach (XmlNode child in node.ChildNodes)
                    if (child.Attributes != null && child.Attributes[attributeName] != null)
                        values.Add(child.Attributes[attributeName].Value);
            return values.ToArray();
        }
    }
}
