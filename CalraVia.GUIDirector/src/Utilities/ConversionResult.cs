/*
 * Lists conversion outcomes; default(ConversionResult) is NotConverted, not Undefined, since
 * values start at zero.
 */
namespace CalraVia.GUIDirector.Utilities
{
    internal enum ConversionResult
    {
        NotConverted,
        ConvertedWithSuccess,
        Error,
        Undefined
    }
}
