namespace CalraVia.GUIDirector.Model.Conversion
{
    /// <summary>The check that the node at the XPath Key of an XML input file holds Value.</summary>
    internal class XPathControl : ConversionControl
    {
        internal string Key { get; set; }
        internal string Value { get; set; }

        internal bool Check(System.Xml.XmlDocument xml)
        {
            System.Xml.XmlNode node = xml.SelectSingleNode(Key);
            return node != null && node.InnerText == Value;
        }
    }
}
