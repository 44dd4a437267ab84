// Stand-in for the Modbus device that Calravia.ModBusLibrary reaches over a serial port or USB:
// a protection relay simulated in memory. Its registers hold the values that reads return and
// writes change; its curves are computed from its settings; its tests trip it. Nothing is canned.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Calravia.ModBusLibrary
{
    public class SimulatedDevice
    {
        public int ObjectCode = 101;
        public int ComPort = 1;
        public byte Address = 1;
        public bool UsbConnected = true;
        public string FirmwareVersion = "1.0";
        /// <summary>The working-session password of each session type.</summary>
        public Dictionary<int, string> Passwords = new Dictionary<int, string> { { 0, "user" }, { 1, "service" } };
        public int LastTestMsb, LastTestLsb;

        internal readonly object Sync = new object();
        private readonly Dictionary<string, object> _registers = new Dictionary<string, object>();

        // group, function, name, monitored item, parameter, writeable, initial value
        internal static readonly object[][] Layout =
        {
            new object[] { 1, 1, "Measures", 1, 1, false, 0.0 },
            new object[] { 1, 1, "Measures", 1, 2, false, 400 },
            new object[] { 1, 1, "Measures", 1, 3, false, false },
            new object[] { 1, 1, "Measures", 2, 1, true, 16.0 },
            new object[] { 1, 1, "Measures", 2, 2, true, 100 },
            new object[] { 2, 1, "Protection", 3, 1, true, 0.5 },
            new object[] { 2, 1, "Protection", 3, 2, true, 0.03 },
        };

        internal static readonly string[] ParameterNames = { "Current", "Voltage", "Tripped", "NominalCurrent", "TripDelay", "GroundThreshold", "DifferentialThreshold" };

        public SimulatedDevice()
        {
            foreach (object[] r in Layout)
                _registers[Key((int)r[0], (int)r[1], (int)r[3], (int)r[4])] = r[6];
        }

        private static string Key(int group, int function, int item, int parameter)
        {
            return group + "|" + function + "|" + item + "|" + parameter;
        }

        public object Read(int group, int function, int item, int parameter)
        {
            lock (Sync)
                return _registers[Key(group, function, item, parameter)];
        }

        /// <summary>Sets a register, as the device's own measures or a write over the line do.</summary>
        public void Write(int group, int function, int item, int parameter, object value)
        {
            lock (Sync)
                _registers[Key(group, function, item, parameter)] = value;
        }

        /// <summary>The tests that the device offers: the trip test that RunTest runs.</summary>
        internal cTest[] Tests()
        {
            cTestParam phase = new cTestParam { Description = "Phase", Description_IDS = 12, TypeParam = 1 };
            phase.Good_Value.CollectionValue.AddRange(new[] { new cItemList { Value = 0, Description = "L1", Description_IDS = 13 }, new cItemList { Value = 1, Description = "L2", Description_IDS = 14 } });
            return new[] { new cTest
            {
                Id_Test = 1, Name = "Trip test", Name_IDS = 10, Description = "Trips the breaker", Description_IDS = 11, Type = 0,
                Dato2_MSB = new cTestParam { Description = "Current %", Description_IDS = 15, TypeParam = 0, Unit = "%", Good_Value = new cGoodValue { Min_Range = 10, Max_Range = 200 } },
                Dato2_LSB = phase
            } };
        }

        internal bool RunTest(int id, byte msb, byte lsb)
        {
            if (id != 1)
                return false;
            lock (Sync)
            {
                LastTestMsb = msb;
                LastTestLsb = lsb;
                Write(1, 1, 1, 3, true);
            }
            return true;
        }

        /// <summary>Trip time (s) of the inverse-time protection at a multiple of the nominal current.</summary>
        internal double TripTime(double multiple)
        {
            return (int)Read(1, 1, 2, 2) / 1000.0 * 13.5 / (multiple - 1);
        }

        internal static double[] Multiples = { 1.1, 1.5, 2, 3, 5, 8, 10 };

        /// <summary>The device on the line (declared after the layout that it is made from).</summary>
        public static SimulatedDevice Current = new SimulatedDevice();
    }
}
