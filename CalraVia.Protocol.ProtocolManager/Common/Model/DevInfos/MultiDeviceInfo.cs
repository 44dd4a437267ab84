using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// The devices of one run of the protocol manager, and the provider that serves them.
    /// </summary>
    public class MultiDeviceInfo
    {
        public MultiDeviceInfo()
        {
            DeviceInfos = new List<SingleDeviceInfo>();
        }

        public List<SingleDeviceInfo> DeviceInfos { get; set; }
        /// <summary>Id of the provider's component in <see cref="ProvidersConfiguration"/>.</summary>
        public string ManagedProtocolProviderId { get; set; }
        /// <summary>The <c>components</c> node of the protocol configuration.</summary>
        public XmlNode ProvidersConfiguration { get; set; }
        public bool DebugMode { get; set; }

        public void AddDevice(SingleDeviceInfo device)
        {
            DeviceInfos.Add(device);
        }

        public int GetDeviceCount()
        {
            return DeviceInfos.Count;
        }

        public List<OperationType> GetAllOperations()
        {
            return DeviceInfos.SelectMany(d => d.Operations).Select(o => o.OpCode).Distinct().ToList();
        }

        public bool OperationFlowCorrectlyCompleted()
        {
            return DeviceInfos.Count > 0 && DeviceInfos.TrueForAll(d => d.AllOperationsCompletedWithSuccess());
        }
    }
}
