/*
 * Holds a test parameter's entered value and its limits. The virtual methods let subclasses change
 * how the value is shown, stored and defaulted.
 */
namespace CalraVia.Core.Tests
{
    /// <summary>An argument of a device test: its type, admitted values and value.</summary>
    public partial class TestParameter
    {
        public string Description { get; set; }
        public int Description_IDS { get; set; }
        public AdmittedValues AdmittedVal { get; set; }
        public ParameterType ParameterType { get; set; }
        public object Value { get; set; }

        public virtual string GetValueToDisplay()
        {
            // A parameter with no value shows null, not an empty string.
            return Value == null ? null : Value.ToString();
        }

        public virtual void SetValue(object obj)
        {
            Value = obj;
        }

        public virtual object GetDefaultValue()
        {
            return null;
        }
    }
}
