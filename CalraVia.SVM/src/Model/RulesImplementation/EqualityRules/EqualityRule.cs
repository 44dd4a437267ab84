/*
 * Equality comparison rule: the Compare override passes when the leaf's value matches the rule's
 * comparison value, and ComparisonValue.CompareValue decides what a match is.
 */
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.EqualityRules
{
    // <summary>
    // Equality rule
    // </summary>
    internal sealed class EqualityRule : CompareRuleBase
    {
        // <summary>
        // EqualityRule rule contructor
        // </summary>
        // <param name="node">The 'equalityRuleType' XmlNode to parse</param>
        internal EqualityRule(XmlNode node) : base(node, RuleType.Equality)
        {
        }

        protected override bool Compare(DynamicValidationInfos info, ComparisonValue compareValue)
        {
            // The leaf's string value is handed over with no conversion in this method.
            return compareValue.CompareValue(info.Value);
        }
    }
}
