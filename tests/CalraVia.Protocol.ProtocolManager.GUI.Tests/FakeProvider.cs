using System.Collections;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Core.ParametersManagement;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;

namespace CalraVia.Protocol.ProtocolManager.GUI.Tests
{
    /// <summary>
    /// The error enum handed to BTException as its type, with 7 as the refused-value code.
    /// </summary>
    public enum FakeErrorCodes
    {
        ValueRefused = 7
    }

    /// <summary>The tests' provider, created by the protocol manager from the providers configuration: it records the calls.</summary>
    public class FakeProvider : ProtocolProvider, ISupervisor, ISupportDeviceLogging, IRS232Working, IVirtualCOMModbus, IFirmwareUpdaterBM
    {
        /// <summary>
        /// Set by every constructor call, so it always points at the newest provider and is shared
        /// across tests.
        /// </summary>
        public static FakeProvider Last;
        public readonly List<string> Calls = new List<string>();
        public bool Monitoring;
        public bool Logging;
        public string Port;
        /// <summary>
        /// Static, so a test that sets it must reset it, or later reads in other tests also fail.
        /// </summary>
        public static bool RefuseReading;

        public FakeProvider()
        {
            Last = this;
        }

        public override void Init() { Calls.Add("Init"); }
        public void StartDeviceParamsMonitor() { Monitoring = true; }
        public void StopDeviceParamsMonitor() { Monitoring = false; }
        /// <summary>
        /// Returns a file name chosen by the flag; a caller passing true gets params-forced.xls.
        /// </summary>
        public string PrintParametersToFile(bool addForceInfo) { return addForceInfo ? "params-forced.xls" : "params.xls"; }
        public bool SetFavorite(object listParam) { return true; }
        public object GetDataForGraphicControl(object arg) { return null; }
        public void SetDeviceLogging(bool active) { Logging = active; }
        public void FirmwareUpdateBootloader() { Calls.Add("FirmwareUpdateBootloader"); }

        public void WriteWriteableParams(Hashtable values)
        {
            // Only the presence of the readOnly key matters. In that case an error progress event
            // is raised before throwing; any other table does nothing.
            if (values.ContainsKey("readOnly"))
            {
                RaiseOperationProgressEvent(CoreProviderProgressNotificationType.OperationError, "err.ValueRefused");
                throw new BTException((int)FakeErrorCodes.ValueRefused, typeof(FakeErrorCodes));
            }
        }

        public void GetWriteableParams()
        {
            // Raises an empty parameter tree tagged as writable parameters, which the GUI tests
            // observe as ParametersUpdatedEvent:WritableParameters.
            RaiseParametersUpdatedEvent(new ParametersTree(), ConvertionParameterTypes.WritableParameters);
        }

        public object[] GetAllDeviceParameters()
        {
            // When refusing, it throws before any progress event is raised.
            if (RefuseReading)
                throw new BTException((int)FakeErrorCodes.ValueRefused, typeof(FakeErrorCodes));
            RaiseOperationStatusChangedEvent(CoreGUINotificationType.OperationProgressChanged, 50, "initOperation", "read");
            // The second entry, writeable, is what the wizard test reads back as Infos[1] of the
            // first entity.
            return new object[] { "readable", "writeable", null };
        }

        public void SetVirtualComParams(bool automaticSearch, List<string> availablePorts, string selectedComPortName, int defBaudRate, params object[] list)
        {
            // Joins the chosen port with the first extra argument, giving for example
            // /dev/ttyS7@1, so the list must hold at least one element.
            Port = selectedComPortName + "@" + list[0];
        }
    }
}

namespace CalraVia.Protocol.ProtocolManager.Providers.TST.BM
{
    /// <summary>The tests' bootloader tool of id "TST": the device answers on Vid 04D8.</summary>
    public class TSTBootloaderTool : BootloaderTool, IBootModeDetectable
    {
        public override int Init(string vid, string pid, string deviceGuid, int? comPortNum)
        {
            base.Init(vid, pid, deviceGuid, comPortNum);
            // The comparison is exact, so only the Vid 04D8 in upper case gives 0 (connected); any
            // other Vid gives the not-connected code 1.
            return vid == "04D8" ? 0 : GetNotConnectedIntCode();
        }

        public override int ExecuteUpdate(Dictionary<string, object> pars) { return 0; }
        public override bool Close() { return true; }
        public override string GetUserMessageBeforeUpgrade() { return null; }
        public override string GetUserMessageAfterUpgrade() { return null; }
        public override int GetNotConnectedIntCode() { return 1; }
    }
}
