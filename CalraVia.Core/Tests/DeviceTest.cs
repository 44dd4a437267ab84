namespace CalraVia.Core.Tests
{
    /// <summary>A test that a device runs on request.</summary>
    public partial class DeviceTest
    {
    }
}
