/*
 * Separates dependency from conflict behaviour for dynamic value rules.
 */
namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    internal enum DynamicValueRuleType
    {
        DynamicValueDependency = 0,
        DynamicValueConflict
    }
}
