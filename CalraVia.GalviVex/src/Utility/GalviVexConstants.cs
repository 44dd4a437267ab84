/*
 * Shared string constants: XPath segment prefixes, the default node id, the dynamic-entity node
 * name and the localization key for unset values.
 */
namespace CalraVia.GalviVex.Utility
{
    internal class GalviVexConstants
    {
        internal const string TabPage = "tabPage";
        internal const string Item = "item";
        internal const string XmlDefaultNodeId = "1";
        internal const string XmlDynamicNodesEntity = "dynamic_entity";
        internal const string NotSetDefaultString = "GalviVex.ValueNotSet";
    }
}
