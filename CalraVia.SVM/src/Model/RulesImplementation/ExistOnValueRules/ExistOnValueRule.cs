/*
 * Existence check for the exist-on-value rule family: the Check override passes when
 * Rule.ExistLeaf finds a leaf at the given XPath in the document.
 */
using System;

using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.Xml;

using CalraVia.SVM.Model.DOM;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
    // <summary>
    // ExistOnValue rule
    // </summary>
    internal class ExistOnValueRule : ExistOnValueBaseRule
    {
        // <summary>
        // ExistOnValue rule contructor
        // </summary>
        // <param name="n">The 'ExistOnValue' XmlNode to parse</param>
        internal ExistOnValueRule(XmlNode n): base(n, RuleType.ExistOnValue)
        {            
        }

        protected override bool Check(XmlDocument doc, String xPath, out XmlNode node)
        {
            // node carries ExistLeaf's output straight through to the caller, whatever the result.
            return Rule.ExistLeaf(doc, xPath, out node);
        }  
    }
}
