/*
 * Substring direction; the values start at 1, so default matches neither.
 */
namespace CalraVia.SVM.Utility
{
    internal enum SubstringOperation
    {
        FromStartToEnd = 1,
        FromEndToStart = 2,
    }
}
