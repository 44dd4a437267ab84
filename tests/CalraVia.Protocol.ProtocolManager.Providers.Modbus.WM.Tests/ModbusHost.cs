/*
 * Sets up what a host needs to reach a simulated Modbus device: a fresh SimulatedDevice, a
 * protocol manager whose providers configuration names the ModBusProtocol component, one
 * MODBUSSingleDeviceInfo with a working session, and the port setup the host makes. The order of
 * the constructor matters. The password and hardware id defaults are read from the new simulated
 * device, and the provider only exists once InitCoreParameters has run.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml;
using Calravia.ModBusLibrary;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using CalraVia.Protocol.ProtocolManager.Providers.Modbus.WM;
using PM = CalraVia.Protocol.ProtocolManager.ProtocolManager;

namespace CalraVia.Protocol.ProtocolManager.Providers.Modbus.WM.Tests
{
    /// <summary>
    /// What the host does to reach a Modbus device: a protocol manager whose providers configuration
    /// names the Modbus provider, a Modbus device info with its working session, the port page's call.
    /// </summary>
    class ModbusHost
    {
        internal readonly PM Manager = new PM();
        internal readonly MODBUSSingleDeviceInfo Device;
        /// <summary>
        /// Holds every notification the manager sends, in arrival order; it is written under a lock
        /// because the monitor notifies from another thread.
        /// </summary>
        internal readonly List<KeyValuePair<string, Dictionary<string, object>>> Events = new List<KeyValuePair<string, Dictionary<string, object>>>();

        internal ModbusHost(string password = null, int? idHw = null)
        {
            SimulatedDevice.Current = new SimulatedDevice();
            // A short data cycle keeps the polling in the monitoring tests quick.
            Library.DataCycleMilliseconds = 20;
            XmlDocument providers = new XmlDocument();
            providers.LoadXml("<components><component id='modbus' name='ModBusProtocol'><namespace>CalraVia.Protocol.ProtocolManager.Providers.Modbus.WM</namespace>" +
                "<path>CalraVia.Protocol.ProtocolManager.Providers.Modbus.WM.dll</path></component></components>");
            // ManagedProtocolProviderId must match the component id 'modbus' in the configuration
            // above.
            MultiDeviceInfo devices = new MultiDeviceInfo { ManagedProtocolProviderId = "modbus", ProvidersConfiguration = providers.DocumentElement };
            // A null password means the one the simulated device holds for session type 1, so only
            // a password passed in can be wrong.
            Device = new MODBUSSingleDeviceInfo { WorkingSessionType = 1, WorkingSessionPassword = password ?? SimulatedDevice.Current.Passwords[1] };
            Device.ChannelInfo.ComPortNum = 1;
            devices.AddDevice(Device);
            ProtocolManagerContext.ID_HWs = new List<int> { idHw ?? SimulatedDevice.Current.ObjectCode };
            ProtocolManagerContext.CurrentChannel = SupportedProtocol.Modbus;
            Manager.NotifyToVC3 += (id, pars) => { lock (Events) Events.Add(new KeyValuePair<string, Dictionary<string, object>>(id, pars)); };
            Manager.InitCoreParameters(devices, Path.GetTempPath(), "en", "UTC", 0, Path.Combine(Path.GetTempPath(), System.Guid.NewGuid().ToString("N")), 0, "CalraVia");
            // Opening the port here is where a wrong password surfaces, so the constructor itself
            // can throw.
            Provider.SetVirtualComParams(false, new List<string> { "COM1" }, "COM1", 38400, 1);
        }

        internal ModBusProtocol Provider
        {
            // Reads the shared static context, so with two hosts alive it gives whichever provider
            // the context holds last.
            get { return (ModBusProtocol)ProtocolManagerContext.CurrentProtocolProvider; }
        }
    }
}
