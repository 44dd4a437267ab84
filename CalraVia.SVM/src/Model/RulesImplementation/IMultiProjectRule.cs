using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation
{
    internal interface IMultiProjectRule
    {
        /// <summary>
        /// Performs a multiproject rule validation
        /// </summary>
        /// <param name="documents">Xml documents Plant</param>
        /// <param name="htLeafDescription">Hashtable with leaves description</param>
        /// <returns>The resulting project validity</returns>
        ProjectValidity Validate(Dictionary<System.Guid, XmlDocument> documents, Hashtable htLeafDescription);
    }
}
