using System;

using CalraVia.Core.Exceptions;

using CalraVia.SVM.Localization;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    // <summary>
    // Minimum with value rule
    // </summary>
    internal class MinimumWithValueRule : StaticNumerousityWithValueRuleBase
    {
        // <summary>
        // Minimum with value rule contructor
        // </summary>
        // <param name="n">The 'minimumWithValueRuleType' XmlNode to parse</param>
        internal MinimumWithValueRule(XmlNode node) : base(node, RuleType.MinimumWithValue)
        {
        }
        
        protected override bool Check(Int32 min, Int32 actualCount)
        {
            return min <= actualCount;
        }
    }
}
