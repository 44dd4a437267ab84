namespace CalraVia.VC3Util.Command.Operation
{
    /// <summary>The systems of a plant that a scan covers (ID_SYSTEM of the scan commands).</summary>
    public enum SystemEnum
    {
        AUTOMATION = 1,
        THERMOREGULATION = 2
    }
}
