// Stand-in for the Microsoft XML Diff and Patch library (not served by a registry): XmlDiff.Compare
// tells whether two XML nodes are the same, in managed code, with only the members the project calls.
using System.Linq;
using System.Xml;

namespace Microsoft.XmlDiffPatch
{
    public class XmlDiff
    {
        /// <summary>
        /// True if the nodes have the same names, values, attributes (in any order) and children
        /// (in order; whitespace and comments aside).
        /// </summary>
        public bool Compare(XmlNode sourceNode, XmlNode changedNode)
        {
            if (sourceNode.NodeType != changedNode.NodeType || sourceNode.Name != changedNode.Name)
                return false;
            if (!(sourceNode is XmlElement))
                return sourceNode.Value == changedNode.Value && SameChildren(sourceNode, changedNode);
            var a = sourceNode.Attributes.Cast<XmlAttribute>().ToDictionary(x => x.Name, x => x.Value);
            var b = changedNode.Attributes.Cast<XmlAttribute>().ToDictionary(x => x.Name, x => x.Value);
            if (a.Count != b.Count || a.Any(x => !b.ContainsKey(x.Key) || b[x.Key] != x.Value))
                return false;
            return SameChildren(sourceNode, changedNode);
        }

        bool SameChildren(XmlNode sourceNode, XmlNode changedNode)
        {
            var a = Significant(sourceNode);
            var b = Significant(changedNode);
            return a.Length == b.Length && a.Zip(b, Compare).All(same => same);
        }

        static XmlNode[] Significant(XmlNode node)
        {
            return node.ChildNodes.Cast<XmlNode>().Where(n => n.NodeType != XmlNodeType.Whitespace
                && n.NodeType != XmlNodeType.SignificantWhitespace && n.NodeType != XmlNodeType.Comment).ToArray();
        }
    }
}
