/*
 * Inequality comparison rule, the exact negation of the equality rule: the Compare override passes
 * when ComparisonValue.CompareValue rejects the leaf's value.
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
    // Inequality rule
    // </summary>
    internal sealed class InequalityRule : CompareRuleBase
    {
        // <summary>
        // InequalityRule rule contructor
        // </summary>
        // <param name="node">The 'inequalityRuleType' XmlNode to parse</param>
        internal InequalityRule(XmlNode node) : base(node, RuleType.Inequality)
        {
        }

        protected override bool Compare(DynamicValidationInfos info, ComparisonValue compareValue)
        {
            // The whole result is negated, so any value for which CompareValue returns false
            // counts as a pass.
            return !compareValue.CompareValue(info.Value);
        }
    }
}
