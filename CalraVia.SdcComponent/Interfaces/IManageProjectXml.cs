using System.Xml;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that shows or edits the project XML that the container hands it.</summary>
    public interface IManageProjectXml
    {
        void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action);
    }
}
