/*
 * Turns each element matched by the relative path conversions/conversion under an extra item node
 * into a Conversion, in document order. A node with no such elements gives an empty list.
 */
using System.Collections.Generic;
using System.Xml;

namespace CalraVia.GUIDirector.Protocol
{
    internal static class Conversions
    {
        /// <summary>The conversion elements under the extra item's conversions node.</summary>
        internal static List<Conversion> ConversionsFromExtraItem(XmlNode extraItemNode)
        {
            var conversions = new List<Conversion>();
            foreach (XmlElement element in extraItemNode.SelectNodes("conversions/conversion"))
                conversions.Add(new Conversion(element));
            return conversions;
        }
    }
}
