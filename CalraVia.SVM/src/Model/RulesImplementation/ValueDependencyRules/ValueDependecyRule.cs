/*
 * Value dependency rule: its Check override passes exactly when the existValue flag it receives is
 * true, the reverse of the value conflict rule.
 */
using System;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    internal sealed class ValueDependecyRule : ValueDependencyRuleBase
    {
        // <summary>
        // ValueDependency rule contructor
        // </summary>
        // <param name="n">The 'ValueDependency' XmlNode to parse</param>
        internal ValueDependecyRule(XmlNode n): base(n, RuleType.ValueDependency)
        {            
        }

        protected override Boolean Check(Boolean existValue)
        {
            // existValue is returned unchanged, so false is the failing case.
            return existValue;
        }
    }
}
