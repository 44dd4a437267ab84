namespace CalraVia.Core.CommonEnums
{
    /// <summary>
    /// The curve of a Modbus device to draw. The curve component names the values It/Ig/Idn,
    /// the Modbus provider ITCURVE/IGCURVE/IDNCURVE: each pair is one value.
    /// </summary>
    public enum ModbusCurveType
    {
        Error = -1,
        It,
        Ig,
        Idn,
        ITCURVE = It,
        IGCURVE = Ig,
        IDNCURVE = Idn
    }
}
