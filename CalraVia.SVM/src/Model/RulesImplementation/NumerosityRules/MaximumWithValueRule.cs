using System;

using CalraVia.Core.Exceptions;

using CalraVia.SVM.Localization;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    // <summary>
    // Maxmum rule
    // </summary>
    internal class MaximumWithValueRule : StaticNumerousityWithValueRuleBase
    {
        // <summary>
        // Maximum with value rule contructor
        // </summary>
        // <param name="n">The 'maximumWithValueRuleType' XmlNode to parse</param>
        internal MaximumWithValueRule(XmlNode n) : base(n, RuleType.MaximumWithValue)
        {
        }
        
        protected override bool Check(Int32 max, Int32 actualCount)
        {
            return max >= actualCount;
        }
    }
}
