namespace CalraVia.Core.Tests
{
    public partial class DeviceTest
    {
    }
}
