/*
 * Builds node collections from a tree configuration XML. Node elements at root level become the
 * ordinary nodes, and node elements under the templates element become template nodes. A single
 * template element can be looked up by its template_id. ParseNodes builds both collections the
 * same way; only the template flag differs.
 */
namespace CalraVia.BTTree.Parser
{
    using CalraVia.BTTree.Model;
    using System;
    using System.Xml;

    /// <summary>
    /// Reads the tree configuration: the nodes under the root "bttree" element, and the
    /// template nodes (with @template_id) under "bttree/templates", from which nodes are added
    /// at run time.
    /// </summary>
    internal static class XMLConfParser
    {
        /// <summary>
        /// Both paths are absolute: they match only node elements directly under the bttree root,
        /// or directly under its templates child.
        /// </summary>
        private const String NodesXPath = "/bttree/node";
        private const String TemplatesXPath = "/bttree/templates/node";

        internal static BTTreeNodeCollection ParseConfXmlNodes(XmlDocument xml, String callerId, String imageRoot, String nodeClass, bool localize)
        {
            return ParseNodes(xml.SelectNodes(NodesXPath), false, callerId, imageRoot, nodeClass, localize);
        }

        internal static BTTreeNodeCollection ParseConfXmlTemplates(XmlDocument xml, String callerId, String imageRoot, String nodeClass, bool localize)
        {
            return ParseNodes(xml.SelectNodes(TemplatesXPath), true, callerId, imageRoot, nodeClass, localize);
        }

        internal static XmlNode GetTemplateNode(XmlDocument xml, String templateId)
        {
            foreach (XmlNode node in xml.SelectNodes(TemplatesXPath))
            {
                // Elements without a template_id are skipped; the first match wins, and null means
                // nothing matched.
                if (node.Attributes["template_id"] != null && node.Attributes["template_id"].Value == templateId)
                    return node;
            }
            return null;
        }

        private static BTTreeNodeCollection ParseNodes(XmlNodeList xmlNodes, bool isTemplate, String callerId, String imageRoot, String nodeClass, bool localize)
        {
            var collection = new BTTreeNodeCollection();
            foreach (XmlNode xmlNode in xmlNodes)
            {
                // Each matched element becomes a root node. The template flag is passed in two
                // parameters, and the collection's DictNodes goes to the constructor.
                var node = new BTTreeTreeNode(xmlNode, true, imageRoot, nodeClass, null, isTemplate,
                                              collection.DictNodes, localize, isTemplate, String.Empty);
                // Each root gets its order index from the collection before it is added to it.
                node.RootNodeOrderIndex = collection.GetNextRootNodeIndex();
                collection.AddNode(node);
            }
            // The image list is filled once, after every node is in the collection.
            collection.FillImageList(callerId);
            return collection;
        }
    }
}
