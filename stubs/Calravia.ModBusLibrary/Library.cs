// Stand-in for Calravia.ModBusLibrary.Library, the Modbus device library: it opens a working
// session, connects to the device (SimulatedDevice) and reads, monitors and writes its registers,
// makes its curves and runs its tests. Only the members that the configurator calls.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;

namespace Calravia.ModBusLibrary
{
    public class Library
    {
        public enum enBrand { BranchJalmeMex, BranchTBX }
        public enum enWorkinSessionType { User = 0, Service = 1 }
        public enum enMediaType { SERIAL, USB }
        public enum enProtocolMode { STD_MODE }
        public enum enBaudRate { BR_38400 }
        public enum enErrorOpenWorkingSession { NoError, ErrorInitializingCrypto, ErrorParameterV1IS6, ErrorParameterNotYetInitialized, ErrorParameterAreDifferent, ErrorParameterBinary, ErrorParameterAreNotFormattedForWrite, InitLibraryNotYetPerformed }
        public enum enErrorCloseWorkingSession { NoError, GenericError, CloseWorkingSessionNotYetPerformed }
        public enum enErrorWorkingSessionCloseError { NoError, SessionClosedByDevice }
        public enum enErrorInitLibrary { NoError, Error_No_disp, ErrorDeviceNotFound }
        public enum enErrorGetDeviceDataFromAddress { NoError, ErrorMemoryLoading, ErrorFormatNotCompliant, ErrorMemoryUsedOverMax, InitLibraryNotYetPerformed, GenericError }
        public enum enErrorGetDeviceService { NoError, InitLibraryNotYetPerformed }
        public enum enErrorGetReadableMonitoredItemsValue { NoError, ErrorUnableToStartMonitorThread, ErrorMonitorAlreadyOn }
        public enum enErrorGetWriteableMonitoredItemsValue { NoError, InitLibraryNotYetPerformed }
        public enum enErrorSetMonitoredItemsValue { NoError, InitLibraryNotYetPerformed }
        public enum enErrorMakeCurveIG { NoError, CalibrationIG_KO, ErrorFormatNotCompliant, ErrorSystemDateNotCompliant, InternalError, ErrorDeviceNotCompliant, ErrorDatabaseIG_ConnectionString, ErrorDatabaseIG_DatabaseOpen, ErrorDatabaseIG_GetData }
        public enum enErrorMakeCurveIT { NoError, CalibrationIT_KO, ErrorFormatNotCompliant, ErrorSystemDateNotCompliant, InternalError, ErrorDeviceNotCompliant, ErrorDatabaseIT_GetData }
        public enum enErrorSendTest { NoError, TestNotDefined, InitLibraryNotYetPerformed }

        public delegate void NewDataCycleEventHandler();
        public delegate void StopDataCycleEventHandler();
        public delegate void ErrorDataCycleEventHandler(enErrorGetReadableMonitoredItemsValue ErrorCode);
        public delegate void WorkingSessionCloseErrorEventHandler(enErrorWorkingSessionCloseError errorcode);

        public event NewDataCycleEventHandler NewDataCycle;
        public event StopDataCycleEventHandler StopDataCycle;
        public event ErrorDataCycleEventHandler ErrorDataCycle;
        public event WorkingSessionCloseErrorEventHandler WorkingSessionCloseError;

        /// <summary>Pause between two data cycles of the monitor.</summary>
        public static int DataCycleMilliseconds = 100;

        public bool ActivityLogging { get; set; }
        public bool Logging { get; set; }
        public string UICulture { get; set; }
        public string PathLogging { get; set; }
        public string PathSystem { get; set; }
        public enBrand Brand { get; set; }

        private SimulatedDevice _device;
        private Thread _monitor;
        private volatile bool _stopMonitor;

        public enErrorOpenWorkingSession OpenWorkingSession(enWorkinSessionType type, string password)
        {
            string expected;
            if (string.IsNullOrEmpty(password))
                return enErrorOpenWorkingSession.ErrorParameterNotYetInitialized;
            if (!SimulatedDevice.Current.Passwords.TryGetValue((int)type, out expected) || expected != password)
                return enErrorOpenWorkingSession.ErrorParameterAreDifferent;
            return enErrorOpenWorkingSession.NoError;
        }

        public enErrorCloseWorkingSession CloseWorkingSession()
        {
            StopMonitoredItemsValue();
            _device = null;
            return enErrorCloseWorkingSession.NoError;
        }

        /// <summary>Connects over a serial port to the device at the address.</summary>
        public enErrorInitLibrary InitLibrary(byte address, enMediaType media, ref enProtocolMode mode, int comPort, ref enBaudRate baudRate, bool autoSearch)
        {
            SimulatedDevice device = SimulatedDevice.Current;
            if (device.ComPort != comPort)
                return enErrorInitLibrary.Error_No_disp;
            if (device.Address != address)
                return enErrorInitLibrary.ErrorDeviceNotFound;
            _device = device;
            return enErrorInitLibrary.NoError;
        }

        /// <summary>Connects over USB.</summary>
        public enErrorInitLibrary InitLibrary(int address, enMediaType media, enProtocolMode mode)
        {
            if (!SimulatedDevice.Current.UsbConnected)
                return enErrorInitLibrary.Error_No_disp;
            _device = SimulatedDevice.Current;
            return enErrorInitLibrary.NoError;
        }

        /// <summary>Reads the device's identity and the description and values of its functions.</summary>
        public enErrorGetDeviceDataFromAddress GetDeviceDataFromAddress(ref cDeviceData data)
        {
            if (_device == null)
                return enErrorGetDeviceDataFromAddress.InitLibraryNotYetPerformed;
            data.ObjectCode = _device.ObjectCode;
            data.SubDevice.Clear();
            data.SubDevice.Add("main");
            data.Functionality.Clear();
            for (int i = 0; i < SimulatedDevice.Layout.Length; i++)
            {
                object[] r = SimulatedDevice.Layout[i];
                cFunctionality function = data.Functionality.Cast<cFunctionality>().FirstOrDefault(f => f.Group == (int)r[0] && f.FunctionInsideGroup == (int)r[1]);
                if (function == null)
                    data.Functionality.Add(function = new cFunctionality { Group = (int)r[0], FunctionInsideGroup = (int)r[1], Name = (string)r[2] });
                System.Collections.ArrayList items = (bool)r[5] ? function.Monitored_Item_Writeable : function.Monitored_Item_Readable;
                cMonitored_Item_RW item = items.Cast<cMonitored_Item_RW>().FirstOrDefault(m => m.ID == (int)r[3]);
                if (item == null)
                    items.Add(item = new cMonitored_Item_RW { ID = (int)r[3] });
                item.Parameters.Add(new cParameter_RW { ID = (int)r[4], Name = SimulatedDevice.ParameterNames[i], Value = _device.Read(function.Group, function.FunctionInsideGroup, item.ID, (int)r[4]) });
            }
            return enErrorGetDeviceDataFromAddress.NoError;
        }

        /// <summary>Reads the services of the device: its tests and the curves it can give.</summary>
        public enErrorGetDeviceService GetDeviceService(ref cDeviceData data)
        {
            if (_device == null)
                return enErrorGetDeviceService.InitLibraryNotYetPerformed;
            data.Tests.Clear();
            data.Tests.AddRange(_device.Tests());
            data.CurveIT_Available = data.CurveIG_Available = data.CurveIDn_Available = true;
            return enErrorGetDeviceService.NoError;
        }

        private void ReadItems(cDeviceData data, bool writeable)
        {
            foreach (cFunctionality function in data.Functionality)
                foreach (cMonitored_Item_RW item in writeable ? function.Monitored_Item_Writeable : function.Monitored_Item_Readable)
                    if (item.ForceRead)
                        foreach (cParameter_RW parameter in item.Parameters)
                            if (parameter.IsFavorite || writeable)
                                parameter.Value = _device.Read(function.Group, function.FunctionInsideGroup, item.ID, parameter.ID);
        }

        public enErrorGetReadableMonitoredItemsValue GetReadableMonitoredItemsValue(ref cDeviceData data)
        {
            if (_device == null)
                return enErrorGetReadableMonitoredItemsValue.ErrorUnableToStartMonitorThread;
            ReadItems(data, false);
            return enErrorGetReadableMonitoredItemsValue.NoError;
        }

        /// <summary>Starts the data cycle: the readable items are read again and again, NewDataCycle after each read.</summary>
        public enErrorGetReadableMonitoredItemsValue StartMonitoredItemsValue(ref cDeviceData data)
        {
            if (_device == null)
                return enErrorGetReadableMonitoredItemsValue.ErrorUnableToStartMonitorThread;
            if (_monitor != null)
                return enErrorGetReadableMonitoredItemsValue.ErrorMonitorAlreadyOn;
            cDeviceData monitored = data;
            _stopMonitor = false;
            _monitor = new Thread(() =>
            {
                while (!_stopMonitor)
                {
                    SimulatedDevice device = _device;
                    if (device == null || (device != SimulatedDevice.Current))
                    {
                        _monitor = null;
                        ErrorDataCycle?.Invoke(enErrorGetReadableMonitoredItemsValue.ErrorUnableToStartMonitorThread);
                        return;
                    }
                    ReadItems(monitored, false);
                    NewDataCycle?.Invoke();
                    Thread.Sleep(DataCycleMilliseconds);
                }
            }) { IsBackground = true };
            _monitor.Start();
            return enErrorGetReadableMonitoredItemsValue.NoError;
        }

        public enErrorGetReadableMonitoredItemsValue StopMonitoredItemsValue()
        {
            Thread monitor = _monitor;
            if (monitor == null)
                return enErrorGetReadableMonitoredItemsValue.NoError;
            _stopMonitor = true;
            if (monitor != Thread.CurrentThread)
                monitor.Join();
            _monitor = null;
            StopDataCycle?.Invoke();
            return enErrorGetReadableMonitoredItemsValue.NoError;
        }

        public enErrorGetWriteableMonitoredItemsValue GetWriteableMonitoredItemsValue(ref cDeviceData data)
        {
            if (_device == null)
                return enErrorGetWriteableMonitoredItemsValue.InitLibraryNotYetPerformed;
            ReadItems(data, true);
            return enErrorGetWriteableMonitoredItemsValue.NoError;
        }

        /// <summary>Writes the writeable parameters whose value differs from the device's, or that are forced.</summary>
        public enErrorSetMonitoredItemsValue SetMonitoredItemsValue(ref cDeviceData data)
        {
            if (_device == null)
                return enErrorSetMonitoredItemsValue.InitLibraryNotYetPerformed;
            foreach (cFunctionality function in data.Functionality)
                foreach (cMonitored_Item_RW item in function.Monitored_Item_Writeable)
                    foreach (cParameter_RW parameter in item.Parameters)
                        if (parameter.ForceWrite || !Equals(parameter.Value, _device.Read(function.Group, function.FunctionInsideGroup, item.ID, parameter.ID)))
                        {
                            _device.Write(function.Group, function.FunctionInsideGroup, item.ID, parameter.ID, parameter.Value);
                            parameter.ForceWrite = false;
                        }
            return enErrorSetMonitoredItemsValue.NoError;
        }

        private DataTable Curve(Func<double, double> current, Func<double, double> time)
        {
            DataTable table = new DataTable("Curve");
            table.Columns.Add("Current", typeof(double));
            table.Columns.Add("Time", typeof(double));
            foreach (double multiple in SimulatedDevice.Multiples)
                table.Rows.Add(current(multiple), time(multiple));
            return table;
        }

        /// <summary>The time-current curve of the phase protection, and the nominal current.</summary>
        public enErrorMakeCurveIT MakeCurveIT(ref DataTable data, ref double nominal)
        {
            if (_device == null)
                return enErrorMakeCurveIT.InternalError;
            double inominal = nominal = (double)_device.Read(1, 1, 2, 1);
            SimulatedDevice device = _device;
            data = Curve(m => m * inominal, device.TripTime);
            return enErrorMakeCurveIT.NoError;
        }

        /// <summary>The curve of the ground protection, and its threshold.</summary>
        public enErrorMakeCurveIG MakeCurveIG(ref DataTable data, ref double nominal)
        {
            return MakeThresholdCurve(1, ref data, ref nominal);
        }

        /// <summary>The curve of the differential protection, and its threshold.</summary>
        public enErrorMakeCurveIG MakeCurveIDn(ref DataTable data, ref double nominal)
        {
            return MakeThresholdCurve(2, ref data, ref nominal);
        }

        private enErrorMakeCurveIG MakeThresholdCurve(int parameter, ref DataTable data, ref double nominal)
        {
            if (_device == null)
                return enErrorMakeCurveIG.InternalError;
            double threshold = nominal = (double)_device.Read(2, 1, 3, parameter);
            SimulatedDevice device = _device;
            data = Curve(m => m * threshold, device.TripTime);
            return enErrorMakeCurveIG.NoError;
        }

        public enErrorSendTest SendTest(int idTest, Enum type, byte msb, byte lsb)
        {
            if (_device == null)
                return enErrorSendTest.InitLibraryNotYetPerformed;
            return _device.RunTest(idTest, msb, lsb) ? enErrorSendTest.NoError : enErrorSendTest.TestNotDefined;
        }

        /// <summary>Writes the parameters read to a spreadsheet file (CSV) in PathLogging.</summary>
        public bool ExportToExcel(ref cDeviceData data)
        {
            if (string.IsNullOrEmpty(PathLogging))
                return false;
            Directory.CreateDirectory(PathLogging);
            using (StreamWriter writer = new StreamWriter(Path.Combine(PathLogging, "parameters.csv")))
                foreach (cFunctionality function in data.Functionality)
                    foreach (cMonitored_Item_RW item in function.Monitored_Item_Readable.Cast<cMonitored_Item_RW>().Concat(function.Monitored_Item_Writeable.Cast<cMonitored_Item_RW>()))
                        foreach (cParameter_RW parameter in item.Parameters)
                            writer.WriteLine("{0};{1};{2}", function.Name, parameter.Name, parameter.Value);
            return true;
        }

        /// <summary>Marks the parameters that the data cycle reads.</summary>
        public void SetFavorite(ref cDeviceData data, List<cFavorite> favorites)
        {
            foreach (cFavorite favorite in favorites)
                foreach (cFunctionality function in data.Functionality)
                    if (function.Group == favorite.Group && function.FunctionInsideGroup == favorite.FunctionInsideGroup)
                        foreach (cMonitored_Item_RW item in function.Monitored_Item_Readable)
                            if (item.ID == favorite.MonitoItemID)
                                foreach (cParameter_RW parameter in item.Parameters)
                                    if (parameter.ID == favorite.ParameterID)
                                        parameter.IsFavorite = favorite.IsFavorite;
        }
    }
}
