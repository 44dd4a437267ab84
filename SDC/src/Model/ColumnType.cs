namespace CalraVia.SDC.Model
{
    /// <summary>
    /// This enum define the ColumnType
    /// </summary>
    internal enum ColumnType
    {
        /// <summary>
        /// The normal type of column
        /// </summary>
        Normal = 0,
        /// <summary>
        /// The Splitter type
        /// </summary>
        Splitter = 1,
        /// <summary>
        /// Unknown column type
        /// </summary>
        Unknown = 2
    }
}
