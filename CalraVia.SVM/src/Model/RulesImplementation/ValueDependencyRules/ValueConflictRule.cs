/*
 * Value conflict rule: its Check override passes when the existValue flag it receives is false,
 * the reverse of the value dependency rule.
 */
using System;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    internal sealed class ValueConflictRule : ValueDependencyRuleBase
    {
        // <summary>
        // ValueConflict rule contructor
        // </summary>
        // <param name="n">The 'ValueConflict' XmlNode to parse</param>
        internal ValueConflictRule(XmlNode n): base(n, RuleType.ValueConflict)
        {            
        }

        protected override Boolean Check(Boolean existValue)
        {
            // A true existValue is the failing case here.
            return (!existValue);
        }
    }
}
