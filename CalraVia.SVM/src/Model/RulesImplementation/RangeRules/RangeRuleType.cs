/*
 * Chooses whether a range rule wants values inside or outside the range.
 */
namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal enum RangeRuleType
    {
        InRange,
        OutOfRange
    }
}
