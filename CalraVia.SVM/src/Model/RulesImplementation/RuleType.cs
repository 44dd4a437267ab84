/*
 * Numeric identifiers for every kind of validation rule, plus Unknown when no kind applies.
 */
namespace CalraVia.SVM.Model.RulesImplementation
{
    /// <summary>
    /// Indicates rules usable
    /// </summary>
    internal enum RuleType
    {
        /// <summary>
        /// Unknown is -1 and no member uses 0, so default(RuleType) matches no named kind.
        /// </summary>
        Unknown = -1,
        Equality = 1,
        Inequality = 2,
        Inclusion = 3,
        AddressesOverlapMultiProject = 4,
        Exclusion = 5,
        Minimum = 6,
        Maximum = 7,
        MinimumWithValue = 8,
        MaximumWithValue = 9,
        Dependency = 10,
        Conflict = 11,
        InverseDependency = 12,
        InverseConflict = 13,
        ValueDependency = 14,
        ValueConflict = 15,
        ExistOnValue = 16,
        NotExistOnValue = 17,
        InRange = 18,
        OutOfRange = 19,
        ComplexInRange = 20,
        ComplexOutOfRange = 21,
        NetMask = 22,
        DynamicValueConflict = 23,
        DynamicValueDependency = 24,
        DynamicMinimumWithValue = 25,
        DynamicMaximumWithValue = 26,
        SubnetMaskCheck = 27,
        DynamicValueDependencyForAddresses = 28,
        AddressesOverlap = 29,
        PasswordOpen = 30,
        MacAddress = 31,
        ConditionedDynamicValueConflict = 32,
        ConditionedDynamicValueDependency = 33,
        /// <summary>
        /// The values run from 1 to 34 without gaps.
        /// </summary>
        BFACodeLength = 34,
    }
}
