namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// Which set of device parameter values an update carries. The protocol side names the two
    /// sets ReadableParameters/WritableParameters, the parameter editor Opened/Closed: each pair
    /// is one value.
    /// </summary>
    public enum ConvertionParameterTypes
    {
        ReadableParameters,
        WritableParameters,
        ParRead,
        UI,
        Opened = ReadableParameters,
        Closed = WritableParameters
    }
}
