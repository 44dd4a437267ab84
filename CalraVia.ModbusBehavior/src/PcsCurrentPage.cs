namespace CalraVia.ModbusBehavior
{
    /// <summary>
    /// Current page of the frame
    /// </summary>
    internal enum PcsCurrentPage
    {
        Nothing,
        Monitoring,
        Curve,
        Configuration,
        ValuesMonitor
    }
}
