namespace CalraVia.SVM.Model.Checks
{
    /// <summary>
    /// Types of Check which exist
    /// </summary>
    internal enum CheckType
    {
        Undefined=-1,
        Normal,
        Specific
    }
}
