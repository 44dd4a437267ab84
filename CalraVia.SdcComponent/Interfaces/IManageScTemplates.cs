using System.Xml;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that writes its template nodes into the project XML after it took it.</summary>
    public interface IManageScTemplates
    {
        void WriteScNodes(XmlDocument projectXml);
    }
}
