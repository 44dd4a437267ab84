namespace CalraVia.Core.Tests
{
    /// <summary>How a test parameter's value is entered: a number, or an item of a list.</summary>
    public enum ParameterType
    {
        Integer,
        MenuStepped
    }
}
