/*
 * Drives the Modbus protocol provider end to end through a ModbusHost against a SimulatedDevice.
 * Tests put values into SimulatedDevice.Current, call the provider, and then check three things:
 * what comes back, what reaches the device, and what the manager notifies into host.Events. Each
 * test builds its own host, and the host constructor replaces SimulatedDevice.Current, so no
 * device state carries from one test to the next. Notifications from the monitor arrive on another
 * thread, so reads of host.Events made while the monitor may run take the same lock the host uses
 * when adding.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Calravia.ModBusLibrary;
using CalraVia.Converters.ModBus;
using CalraVia.Core.Exceptions;
using CalraVia.Core.ParametersManagement;
using CalraVia.ModbusTests;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using Xunit;

namespace CalraVia.Protocol.ProtocolManager.Providers.Modbus.WM.Tests
{
    public class ModBusProtocolTests
    {
        /// <summary>
        /// Flattens the parameters of all categories and returns the value of the one whose
        /// Description matches; Single fails the test if the description is missing or appears
        /// twice.
        /// </summary>
        static object ValueOf(ParametersTree tree, string description)
        {
            return tree.Categories.SelectMany(c => c.Parameters).Single(p => p.Description == description).Value;
        }

        [Fact]
        public void ReadsTheDeviceItsTestsAndCurvesInAWorkingSessionThenClosesIt()
        {
            ModbusHost host = new ModbusHost();
            // The Voltage check below expects this 398, and the second write likewise feeds the
            // NominalCurrent check.
            SimulatedDevice.Current.Write(1, 1, 1, 2, 398);
            SimulatedDevice.Current.Write(1, 1, 2, 1, 18.0);

            // The result is positional: element 0 is the readable tree, element 1 is the tree
            // holding NominalCurrent, and element 2 is the curves presence.
            object[] all = host.Provider.GetAllDeviceParameters();

            Assert.Equal(398, ValueOf((ParametersTree)all[0], "Voltage"));
            Assert.Equal(18.0, ValueOf((ParametersTree)all[1], "NominalCurrent"));
            Assert.True(((CurvesPresence)all[2]).IDN);
            // Single requires the read to have left exactly one available test on the device info.
            ModbusTest test = (ModbusTest)host.Device.AvailableTests.Single();
            Assert.Equal(ModbusTestParameterType.Msb, test.Dato_2_MSB.TestParameterType);

            // once closed, the session opens again for the next read, now with the password the device holds
            host.Provider.CloseSession();
            // The host opened working session type 1 with the old password, so the reopened
            // session is refused with code 4, the same code a wrong password gives at
            // construction.
            SimulatedDevice.Current.Passwords[1] = "changed";
            BTException error = Assert.Throws<BTException>(() => host.Provider.GetWriteableParams());
            Assert.Equal(4, error.ErrorCode);
        }

        [Fact]
        public void WritesWriteableParametersAndReadsThemBack()
        {
            ModbusHost host = new ModbusHost();
            SimulatedDevice.Current.Write(1, 1, 2, 2, "v1");
            host.Provider.GetAllDeviceParameters();

            // Writes three writeable parameters in one call: a number, a value whose text carries
            // more after a '|' (only 0.1 must reach the device), and a string that replaces the
            // "v1" written above.
            host.Provider.WriteWriteableParams(new Hashtable { { "PNW|2|1|1|1|0", "20.5" }, { "PNW|3|2|2|1|0", "0.1|*" }, { "PNW|2|2|1|1|0", "v2" } });
            // Reading the writeables back raises a ParametersUpdatedEvent whose "Pars" tree is
            // checked below.
            host.Provider.GetWriteableParams();

            Assert.Equal(20.5, SimulatedDevice.Current.Read(1, 1, 2, 1));
            Assert.Equal(0.1, SimulatedDevice.Current.Read(2, 1, 3, 2));
            Assert.Equal("v2", SimulatedDevice.Current.Read(1, 1, 2, 2));
            // Last takes the newest such event, the one raised by the read after the write.
            ParametersTree readBack = (ParametersTree)host.Events.Last(e => e.Key == ProtocolProvider.ParametersUpdatedEventId).Value["Pars"];
            Assert.Equal(20.5, ValueOf(readBack, "NominalCurrent"));
        }

        [Fact]
        public void MonitoringSendsAChangedValueToTheHostUntilStopped()
        {
            ModbusHost host = new ModbusHost();
            host.Provider.GetAllDeviceParameters();
            host.Provider.StartDeviceParamsMonitor();
            // No monitor cycle has run yet, so there is no graph data; after the polling below it
            // must exist.
            Assert.Null(host.Provider.GetDataForGraphicControl(CalraVia.Core.CommonEnums.ModbusCurveType.It));

            SimulatedDevice.Current.Write(1, 1, 1, 1, 12.5);
            Func<bool> seen = () =>
            {
                // ModbusHost adds events from the monitor thread under this same lock, so the list
                // is locked while it is searched.
                lock (host.Events)
                    return host.Events.Any(e => e.Key == "ParametersUpdatedEvent" && (ConvertionParameterTypes)e.Value["ParameterTypes"] == ConvertionParameterTypes.ReadableParameters
                        && ((ParametersTree)e.Value["Pars"]).Categories.SelectMany(c => c.Parameters).Any(p => p.Description == "Current" && 12.5.Equals(p.Value)));
            };
            // Polls at most 100 times every 20 ms, about two seconds, and stops as soon as the
            // event is seen.
            for (int i = 0; i < 100 && !seen(); i++)
                Thread.Sleep(20);
            // The monitor is stopped before asserting, so the final checks do not race with a
            // running cycle.
            host.Provider.StopDeviceParamsMonitor();

            Assert.True(seen());
            Assert.NotNull(host.Provider.GetDataForGraphicControl(CalraVia.Core.CommonEnums.ModbusCurveType.It));

            // the device goes off the line while monitored: the host hears of the broken data cycle
            host.Provider.StartDeviceParamsMonitor();
            // Swapping the current simulated device under the restarted monitor is what breaks the
            // cycle; the polling below then waits for the ErrorDataCycle notification.
            SimulatedDevice.Current = new SimulatedDevice();
            Func<bool> broken = () => { lock (host.Events) return host.Events.Any(e => e.Key == "ErrorDataCycle"); };
            for (int i = 0; i < 100 && !broken(); i++)
                Thread.Sleep(20);
            Assert.True(broken());
        }

        [Fact]
        public void AWrongDeviceOrPasswordOrPortIsRefused()
        {
            // idHw 7 replaces the simulated device's ObjectCode in ProtocolManagerContext.ID_HWs,
            // so the connected device does not match the expected one.
            BTException wrongDevice = Assert.Throws<BTException>(() => new ModbusHost(idHw: 7).Provider.GetAllDeviceParameters());
            Assert.Equal((int)ModBusProtocol.ErrorCodes.WrongDeviceConnected, wrongDevice.ErrorCode);

            // This fails already in the constructor: the message shows that the session opening,
            // reached through SetVirtualComParams, is refused.
            BTException wrongPassword = Assert.Throws<BTException>(() => new ModbusHost(password: "guess"));
            Assert.Equal(4, wrongPassword.ErrorCode);
            Assert.Equal("Fatal error of the Modbus library in OpenWorkingSession: ErrorParameterAreDifferent", wrongPassword.Message);

            ModbusHost host = new ModbusHost();
            // Asks for COM2 with no port list, while the device info is set to port 1.
            BTException noDevice = Assert.Throws<BTException>(() => host.Provider.SetVirtualComParams(false, null, "COM2", 38400, 2));
            Assert.Contains("ErrorDeviceNotFound", noDevice.Args);

            // Switches the shared static context to USB and disconnects the simulated USB device;
            // the next host constructor sets the channel back to Modbus.
            ProtocolManagerContext.CurrentChannel = SupportedProtocol.COM_USB;
            SimulatedDevice.Current.UsbConnected = false;
            BTException noUsbDevice = Assert.Throws<BTException>(() => host.Provider.GetAllDeviceParameters());
            Assert.Contains("Error_No_disp", noUsbDevice.Args);
        }
    
        [Fact]
        public void ReadsOnlyTheNodesLeftVisible()
        {
            ModbusHost host = new ModbusHost();
            ParametersTree readable = (ParametersTree)host.Provider.GetAllDeviceParameters()[0];
            // Mirrors the readable tree as checkable nodes, with every parameter checked except
            // Current.
            List<GenericTreeItem> nodes = readable.Categories.Select(c =>
            {
                GenericTreeItem node = new GenericTreeItem { LinkedItem = c };
                node.Children.AddRange(c.Parameters.Select(p => new GenericTreeItem { LinkedItem = p, IsChecked = p.Description != "Current" }));
                return node;
            }).ToList();
            Assert.True(host.Provider.SetFavorite(nodes));

            SimulatedDevice.Current.Write(1, 1, 1, 1, 9.0);
            SimulatedDevice.Current.Write(1, 1, 1, 2, 230);
            // Current is set to 9.0 but left unchecked, so the export shows it as 0, while the
            // checked Voltage shows 230.
            string folder = host.Provider.PrintParametersToFile(false);

            // The returned folder holds parameters.csv, whose lines have the form
            // Category;Description;Value.
            string[] lines = File.ReadAllLines(Path.Combine(folder, "parameters.csv"));
            Assert.Contains("Measures;Voltage;230", lines);
            Assert.Contains("Measures;Current;0", lines);
        }
    }
}
