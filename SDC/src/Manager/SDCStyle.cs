namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// This enum define the sdc SDCStyle. It uses a bitwise notation.
    /// </summary>
    internal enum SDCStyle
    {
        /// <summary>
        /// SDCStyle unknown
        /// </summary>
        Unknown = 0x00,

        /// <summary>
        /// SDCStyle SingleStep
        /// </summary>
        SingleStep = 0x01,

        /// <summary>
        /// SDCStyle Tab
        /// </summary>
        Tab = 0x02,

        /// <summary>
        /// SDCStyle Wizard
        /// </summary>
        Wizard = 0x04
    }
}
