using System.Xml;

namespace CalraVia.GUIDirector.Protocol
{
    /// <summary>A conversion of an extra during a protocol operation: a conversion element of the extra's conversions node.</summary>
    internal class Conversion
    {
        internal Conversion(XmlElement definition)
        {
            Definition = definition;
        }

        internal XmlElement Definition { get; private set; }
    }
}
