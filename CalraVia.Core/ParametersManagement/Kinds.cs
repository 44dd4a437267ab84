namespace CalraVia.Core.ParametersManagement
{
    /// <summary>The kind of a device parameter's value.</summary>
    public enum Kinds
    {
        Integer,
        IntegerList,
        Float,
        String,
        Time
    }
}
