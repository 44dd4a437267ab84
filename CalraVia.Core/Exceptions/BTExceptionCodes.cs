namespace CalraVia.Core.Exceptions
{
    /// <summary>
    /// Error codes of the framework's own operations (files and folders).
    /// </summary>
    public enum BTExceptionCodes
    {
        Undefined = -1,
        FileNotFound = 2,
        FileOpeningFailed,
        CopyFolderFailed
    }
}
