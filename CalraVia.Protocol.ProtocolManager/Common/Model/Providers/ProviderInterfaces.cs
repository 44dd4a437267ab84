using System.Collections;
using System.Collections.Generic;
using CalraVia.Core.Tests;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.Providers
{
    /// <summary>A provider that reads, monitors and writes the parameters of a device.</summary>
    public interface ISupervisor
    {
        void StartDeviceParamsMonitor();
        void StopDeviceParamsMonitor();
        string PrintParametersToFile(bool arg);
        bool SetFavorite(object listParam);
        object GetDataForGraphicControl(object arg);
        void WriteWriteableParams(Hashtable values);
        void GetWriteableParams();
        object[] GetAllDeviceParameters();
    }

    public interface ISupportDeviceTest
    {
        bool ExecuteTest(DeviceTest test);
    }

    public interface ISupportDeviceLogging
    {
        void SetDeviceLogging(bool active);
    }

    /// <summary>A provider whose communication session the caller opens and closes.</summary>
    public interface ICallerManageableCommSession
    {
        void OpenSession();
        void CloseSession();
        void GetSessionStatusAsynch();
        void AbortSession();
    }

    /// <summary>A provider that can work over a serial port.</summary>
    public interface IRS232Working
    {
    }

    /// <summary>A Modbus provider that works over a (virtual) COM port.</summary>
    public interface IVirtualCOMModbus
    {
        void SetVirtualComParams(bool automaticSearch, List<string> availablePorts, string selectedComPortName, int defBaudRate, params object[] list);
    }

    public interface IConfigurationManager
    {
        void DownloadCfg();
        void UploadCfg();
    }

    public interface IFirmwareUpdaterWM
    {
        void FirmwareUpdateWorkingMode();
    }

    public interface IFirmwareUpdaterBM
    {
        void FirmwareUpdateBootloader();
    }

    public interface ISupportOperationAbort
    {
        void CancelOperation();
    }
}
