namespace CalraVia.GUIDirector.Model
{
	/// <summary>
    /// Enumeratore utilizzato per indicare che protocollo verrà utilizzato per colloquiare
    /// con lo specifico device.
	/// </summary>
    public enum ManagedProtocolProvider
    {
        Undefined = -1,
        BTESU2 = 0,
        BTESU3 = 1,
        PELSARIO = 2,
        MODBUS = 3,
        SECURITYACCESSTHERMO = 4,
        PI = 5,
        ACCESS = 6
    }
}
