/*
 * Holds a device's friendly name and protocol-related settings as properties. The download, upload
 * and update ranges start as "all", and every other property keeps its default until it is set.
 */
namespace CalraVia.GUIMasterCommon
{
    public class DeviceInformationBase
    {
        #region Constructor ...

        public DeviceInformationBase()
        {
            DwnRange = "all";
            UplRange = "all";
            UpdRange = "all";
        }

        #endregion

        #region Public Properties ...

        public string DeviceFriendlyName { get; set; }
        public string DwnRange { get; set; }
        public string UplRange { get; set; }
        public string UpdRange { get; set; }
        public string SendDataTime { get; set; }
        public string AskVigikVersion { get; set; }
        public string CheckPhysicalConf { get; set; }
        public int ProtocolInt { get; set; }

        #endregion
    }
}
