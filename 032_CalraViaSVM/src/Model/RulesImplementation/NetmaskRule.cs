using System;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation
{
    // <summary>
    // Rule to validate networks
    // </summary>
    internal class NetmaskRule : Rule
    {
        // <summary>
        // Constructor of NetmaskRule class
        // </summary>
        // <param name="n">The 'netmaskRuleType' XmlNode to parse</param>
        internal NetmaskRule(XmlNode n) : base(n, RuleType.NetMask)
        {
        }

        // <summary>
        // Validate the Netmask rule
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <returns>A collection of violations for current rule </returns>
        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htDescription)
        {
            throw new NotImplementedException();
        }
    }
}
