namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Types of comparison for check
    /// </summary>
    internal enum ComparisonValueType
    {
        Value,
        RegularExpression
    }
}
