using System;
using System.Xml;

using CalraVia.Core.Validation.ProjectsValidity;

using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    // <summary>
    // Minimum rule
    // </summary>
    internal class MinimumRule : StaticNumerousityRuleBase
    {
        // <summary>
        // Minimum rule contructor
        // </summary>
        // <param name="n">The 'minimumRuleType' XmlNode to parse</param>
        internal MinimumRule(XmlNode n) : base(n, RuleType.Minimum)
        {
        }

        // <summary>
        // Check minimum numerosity
        // </summary>
        // <param name="count">The number of element expected</param>
        // <param name="nl">The nodelist to be checked</param>
        // <returns>
        //  true if minimum logic is respected, false otherwise
        // </returns>
        protected override bool Check(Int32 count, XmlNodeList nl)
        {
            Int32 currentCount = (nl == null) ? 0 : nl.Count;
            return currentCount >= count;
        }        
    }
}
