using System;
using System.Text.RegularExpressions;
using System.Xml;

namespace CalraVia.Core.XML
{
    /// <summary>
    /// XPath helpers for the project XML: paths joined with single slashes, missing elements
    /// created on the way, item paths rewritten for the journal of modified paths.
    /// </summary>
    public static partial class XMLParser
    {
        static readonly Regex _slashes = new Regex("/{2,}");
        static readonly Regex _lastId = new Regex(@"\[@id=([^\]]*)\](?!.*\[@id=)");

        /// <summary>The path with repeated slashes made one and without a trailing slash.</summary>
        public static string FormatXPath(string xPath)
        {
            if (string.IsNullOrEmpty(xPath))
                return xPath;
            string path = _slashes.Replace(xPath, "/");
            return path.Length > 1 ? path.TrimEnd('/') : path;
        }

        public static string CombinePath(string path1, string path2)
        {
            if (string.IsNullOrEmpty(path1))
                return FormatXPath(path2);
            if (string.IsNullOrEmpty(path2))
                return FormatXPath(path1);
            return FormatXPath(path1 + "/" + path2);
        }

        /// <summary>
        /// The node at the relative path under father; each missing step is created as an element
        /// (a step "name[@attr=value]" gets the attribute too).
        /// </summary>
        public static XmlNode SafeCreateChildNode(XmlNode father, string relativePath)
        {
            XmlDocument doc = father as XmlDocument ?? father.OwnerDocument;
            XmlNode current = father;
            foreach (string step in FormatXPath(relativePath).Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                XmlNode next = current.SelectSingleNode(step);
                if (next == null)
                {
                    Match m = Regex.Match(step, @"^([^\[]+)(?:\[@([^=\]]+)=['""]?([^'""\]]*)['""]?\])?$");
                    XmlElement element = doc.CreateElement(m.Groups[1].Value);
                    if (m.Groups[2].Success)
                        element.SetAttribute(m.Groups[2].Value, m.Groups[3].Value);
                    next = current.AppendChild(element);
                }
                current = next;
            }
            return current;
        }

        /// <summary>
        /// The path with the last step named tag given the 1-based position of the element that
        /// the path selects (for example .../tabPage/item[@id=5] to .../tabPage[2]/item[@id=5]).
        /// </summary>
        public static string AddIndexToLastTagInPath(XmlDocument xml, string path, string tag)
        {
            int at = path.LastIndexOf("/" + tag + "/", StringComparison.Ordinal);
            XmlNode node = xml.SelectSingleNode(path);
            if (at < 0 || node == null)
                return path;
            while (node != null && node.Name != tag)
                node = node.ParentNode;
            if (node == null)
                return path;
            int index = 1;
            for (XmlNode sibling = node.PreviousSibling; sibling != null; sibling = sibling.PreviousSibling)
                if (sibling.Name == tag)
                    index++;
            int end = at + tag.Length + 1;
            return path.Substring(0, end) + "[" + index + "]" + path.Substring(end);
        }

        /// <summary>The path with the value of its last [@id=…] step replaced by id.</summary>
        public static string ChangeLastId(string path, string id)
        {
            return _lastId.Replace(path, "[@id=" + id + "]");
        }

        /// <summary>The path with the condition of the tab page step before the item step removed.</summary>
        public static string RemoveTabPageName(string path, string tabPageTag, string itemTag)
        {
            if (string.IsNullOrEmpty(path))
                return path;
            return Regex.Replace(path, "/" + Regex.Escape(tabPageTag) + @"\[[^\]]*\]/" + Regex.Escape(itemTag), "/" + tabPageTag + "/" + itemTag);
        }
    }
}
