/*
 * Declares the one method through which an implementer receives a project XmlDocument with its
 * action and parameters.
 */
using System.Collections.Generic;
using System.Xml;

namespace CalraVia.GUIMasterComponent.Interfaces
{ 
    public interface IManageProjectXml
    {
        void SetProjectXml(object sender, XmlDocument projectXml, CalraVia.Core.CommonEnums.SetProjectXmlAction action, Dictionary<string, object> additionalParameters);
    }
} 
