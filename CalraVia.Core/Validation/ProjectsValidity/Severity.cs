namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// Severity of a validity item. The parts spell the same level in several ways;
    /// each spelling meets on one value.
    /// </summary>
    public enum Severity
    {
        NONE = 0,
        Info = 1,
        WARNING = 2,
        Warning = WARNING,
        warning = WARNING,
        MEDIUM = WARNING,
        ERROR = 3,
        Error = ERROR,
        error = ERROR,
        HIGH = ERROR,
        BLOCKING = 4,
        Fatal = BLOCKING,
        fatal = BLOCKING,
        CRITICAL = BLOCKING,
        ParameterException = 5
    }
}
