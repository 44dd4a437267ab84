using System.Collections.Generic;
using System.Threading;
using CalraVia.Core.Exceptions;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.UpdateLib;

namespace CalraVia.Protocol.ProtocolManager.Providers.Pelsario
{
    /// <summary>
    /// Provider of the Pelsario devices, over their serial link (parts 033, 030, 039): reads the device information
    /// on the port that the wizard's serial page sets.
    /// </summary>
    public class PelsarioProtocol : ProtocolProvider, IRS232Working
    {
        private const int AnswerTimeout = 30000;

        public override Dictionary<string, object> GetDeviceInfo()
        {
            Nit.Pelsario.Comm.Core.Core core = CoreFactory.GetCore();
            if (!core.Open(DeviceInfo.ChannelInfo.ComPortName, false))
                throw new BTException("No device on the port " + DeviceInfo.ChannelInfo.ComPortName);
            DevInfoData info = null;
            ValidationResult validation = null;
            string cause = null;
            var done = new ManualResetEvent(false);
            var reader = new DeviceInformation();
            reader.OnDeviceInformationResult += (i, v, c) => { info = i; validation = v; cause = c; done.Set(); };
            try
            {
                reader.Identification();
                if (!done.WaitOne(AnswerTimeout))
                    throw new BTException("The device does not answer");
            }
            finally
            {
                reader.Close();
                core.Close();
            }
            if (validation.Error != DeviceInformation.DeviceError.None)
                throw new BTException("The device does not answer: " + validation.Error + " " + cause);
            string fw = string.Format("{0}.{1}.{2}", info.FwVersion.Version, info.FwVersion.Release, info.FwVersion.Build);
            string hw = string.Format("{0}.{1}.{2}", info.HwVersion.Version, info.HwVersion.Release, info.HwVersion.Build);
            RaiseOperationProgressEvent(CoreProviderProgressNotificationType.OperationMessage, "pelsario.deviceInfo",
                info.ModObj.ToString(), fw, hw, info.DeviceState.ToString(), info.BufferSize.ToString());
            return new Dictionary<string, object>
            {
                { "ModObj", info.ModObj }, { "FwVersion", fw }, { "HwVersion", hw }, { "State", info.DeviceState }, { "BufferSize", info.BufferSize }
            };
        }
    }
}
