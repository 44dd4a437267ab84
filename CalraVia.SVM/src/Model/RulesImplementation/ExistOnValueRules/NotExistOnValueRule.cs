/*
 * Non-existence check for the exist-on-value rule family: the Check override passes when
 * Rule.ExistLeaf finds no leaf at the given XPath.
 */
using System;

using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Model.DOM;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
    // <summary>
    // NotExistOnValue rule
    // </summary>
    internal class NotExistOnValueRule : ExistOnValueBaseRule
    {
        // <summary>
        // NotExistOnValue rule contructor
        // </summary>
        // <param name="n">The 'NotExistOnValue' XmlNode to parse</param>
        internal NotExistOnValueRule(XmlNode n): base(n, RuleType.NotExistOnValue)
        {            
        }

        protected override bool Check(XmlDocument doc, String xPath, out XmlNode node)
        {
            // Only the boolean is negated; node still holds ExistLeaf's output, so a failing check
            // gives the caller what the lookup found.
            return (!Rule.ExistLeaf(doc, xPath, out node));
        }  
    }
}
