namespace CalraVia.SDC.Model
{
    /// <summary>
    /// This enum define the WidthType
    /// </summary>
    internal enum WidthType
    {
        /// <summary>
        /// The fixed width type
        /// </summary>
        Fixed = 0,
        /// <summary>
        /// The Percentage with type
        /// </summary>
        Percentage = 1,
        /// <summary>
        /// Unknow width type
        /// </summary>
        Unknown = 2
    }
}
