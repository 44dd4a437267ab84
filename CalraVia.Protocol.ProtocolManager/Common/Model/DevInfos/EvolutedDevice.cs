using System.Collections.Generic;
using System.IO;
using CalraVia.Core.Tests;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// A device with an identity, a temp folder, a boot mode and tests.
    /// </summary>
    public class EvolutedDevice : SingleDeviceInfo
    {
        private List<DeviceTest> _availableTests = new List<DeviceTest>();

        public bool IsInBootMode { get; set; }
        public string ServicePackFullPath { get; set; }

        public List<DeviceTest> AvailableTests
        {
            get { return _availableTests; }
        }

        public void SetAvailableTests(List<DeviceTest> tests)
        {
            _availableTests = tests ?? new List<DeviceTest>();
        }

        public string GetIdentifier()
        {
            return Guid.ToString();
        }

        /// <summary>The device's own folder under the given temp folder.</summary>
        public string GetTempDir(string tmpFolder)
        {
            return Path.Combine(tmpFolder ?? Path.GetTempPath(), GetIdentifier());
        }
    }
}
