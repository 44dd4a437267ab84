/*
 * Declares the dynamic value conflict rule, passing its two rule type values to DynamicValueRule
 * unchanged.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
	internal sealed class DynamicValueConflictRule : DynamicValueRule
	{
		internal DynamicValueConflictRule(XmlNode n)
			: base(n, RuleType.DynamicValueConflict, DynamicValueRuleType.DynamicValueConflict)
		{
		}
	}
}
