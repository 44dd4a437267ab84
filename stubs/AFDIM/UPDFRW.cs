// Stand-in for AFDIM.UPDFRW, the tool that updates a Modbus device's firmware in working mode:
// it reads the firmware that the device description names and loads it into the device on the
// COM port (the simulated device of the Calravia.ModBusLibrary stand-in), if the device's object
// code is one of ID_HWs.
using System.Collections.Generic;
using System.Xml;
using Calravia.ModBusLibrary;

namespace AFDIM
{
    public class UPDFRW
    {
        public enum enBaudRate { BT38400 }
        public enum enProtocolMode { ModBus }
        public enum enBrand { CALRAVIA, CALBERIX, VELDENIA }

        private string _firmwareVersion;

        public bool Logging { get; set; }
        public string UICulture { get; set; }
        public enBaudRate BaudRate { get; set; }
        public enProtocolMode ProtocolMode { get; set; }
        public List<int> ID_HWs { get; set; }
        public enBrand Brand { get; set; }
        public string PathCommonApplicationData { get; set; }
        public string PathMyDocument { get; set; }
        public int CommPort { get; set; }

        /// <summary>Reads the device description (a &lt;firmware version="…"/&gt; element in it); reply is "TRUE" or "FALSE".</summary>
        public void Init(string deviceDescriptionPath, ref string reply)
        {
            try
            {
                XmlDocument description = new XmlDocument();
                description.Load(deviceDescriptionPath);
                XmlElement firmware = description.SelectSingleNode("//firmware") as XmlElement;
                _firmwareVersion = firmware == null ? null : firmware.GetAttribute("version");
            }
            catch (System.Exception)
            {
                _firmwareVersion = null;
            }
            reply = string.IsNullOrEmpty(_firmwareVersion) ? "FALSE" : "TRUE";
        }

        /// <summary>Loads the firmware into the device on CommPort.</summary>
        public void RunAction()
        {
            SimulatedDevice device = SimulatedDevice.Current;
            if (_firmwareVersion == null || device.ComPort != CommPort || ID_HWs == null || !ID_HWs.Contains(device.ObjectCode))
                throw new System.InvalidOperationException("No device to update on port " + CommPort);
            device.FirmwareVersion = _firmwareVersion;
        }
    }
}
