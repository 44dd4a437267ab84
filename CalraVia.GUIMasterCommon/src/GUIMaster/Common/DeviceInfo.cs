/*
 * Holds one device's project name, device type, MAC and IP address, plus a DragAndDropSender
 * reference.
 */
using CalraVia.Core.Utils;

namespace CalraVia.GUIMaster.Common
{
    public class DeviceInfo
    {
        public string ProjectName { get; set; }
        public string DeviceType { get; set; }
        public string MacAddress { get; set; }
        public string IPAddress { get; set; }

        public DragAndDropSender DragAndDropSender { get; set; }
    }
}
