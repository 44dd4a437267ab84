namespace CyneVex
{
    /// <summary>
    /// A key object (function) of a device.
    /// </summary>
    public class KeyObject
    {
    }
}
