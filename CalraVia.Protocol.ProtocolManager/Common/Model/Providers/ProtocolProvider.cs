/*
 * Base contract of a protocol provider: the host subscribes to its three events, calls
 * SetDeviceParams with the device, then calls the operation methods. The default operation methods
 * throw a BTException with OPERATION_NOT_SUPPORTED, so a subclass overrides only what it supports.
 * The protected Raise helpers copy each event delegate to a local before the null check. An
 * unsubscribe between the check and the call therefore cannot cause a call on null.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.ParametersManagement;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.Providers
{
    /// <summary>
    /// Base of every protocol provider: the object that talks to a device. The protocol manager
    /// creates it from the providers configuration and hands it the device to work on.
    /// </summary>
    public abstract class ProtocolProvider : IDisposable
    {
        /// <summary>
        /// Id that RaiseParametersUpdatedEvent passes with GenericEvent; host handlers match on
        /// this exact string.
        /// </summary>
        public const string ParametersUpdatedEventId = "ParametersUpdatedEvent";

        public event ReportStatusChangeHandler OperationStatusChanged;
        public event OperationProgressHandler OperationProgress;
        /// <summary>Events for the host (parameters updated, monitoring errors, ...).</summary>
        public event ProviderEventHandler GenericEvent;

        /// <summary>
        /// Null until SetDeviceParams runs; subclasses read it during their operations.
        /// </summary>
        protected SingleDeviceInfo DeviceInfo { get; private set; }

        public virtual void Init()
        {
        }

        public virtual void SetDeviceParams(SingleDeviceInfo deviceInfo)
        {
            DeviceInfo = deviceInfo;
        }

        /// <summary>
        /// Throwing instead of doing nothing tells the caller that this provider does not support
        /// the operation.
        /// </summary>
        public virtual void SetResources(List<BTFileInfo> files)
        {
            throw new BTException((int)ProtocolManagerErrorCodes.OPERATION_NOT_SUPPORTED, typeof(ProtocolManagerErrorCodes));
        }

        public virtual void ResetResources()
        {
            throw new BTException((int)ProtocolManagerErrorCodes.OPERATION_NOT_SUPPORTED, typeof(ProtocolManagerErrorCodes));
        }

        public virtual Dictionary<string, object> GetDeviceInfo()
        {
            throw new BTException((int)ProtocolManagerErrorCodes.OPERATION_NOT_SUPPORTED, typeof(ProtocolManagerErrorCodes));
        }

        public virtual void GetDeviceInfoAsynch()
        {
            throw new BTException((int)ProtocolManagerErrorCodes.OPERATION_NOT_SUPPORTED, typeof(ProtocolManagerErrorCodes));
        }

        /// <summary>The enum of the error codes that this provider's exceptions carry.</summary>
        public virtual Type GetErrorCodesEnum()
        {
            // Subclasses with their own error codes override this to return their enum.
            return typeof(ProtocolManagerErrorCodes);
        }

        public virtual void Dispose()
        {
        }

        protected void RaiseGenericEvent(string id, Dictionary<string, object> pars)
        {
            ProviderEventHandler handler = GenericEvent;
            if (handler != null)
                handler(id, pars);
        }

        /// <summary>
        /// Packs the tree and the types under the keys Pars and ParameterTypes; handlers must read
        /// them with these exact keys.
        /// </summary>
        protected void RaiseParametersUpdatedEvent(ParametersTree pars, ConvertionParameterTypes parameterTypes)
        {
            RaiseGenericEvent(ParametersUpdatedEventId, new Dictionary<string, object>
            {
                { "Pars", pars },
                { "ParameterTypes", parameterTypes }
            });
        }

        /// <summary>
        /// msgArgs is params, so callers may pass no arguments; handlers then receive an empty
        /// array.
        /// </summary>
        protected void RaiseOperationStatusChangedEvent(CoreGUINotificationType type, int percentage, string msgCode, params string[] msgArgs)
        {
            ReportStatusChangeHandler handler = OperationStatusChanged;
            if (handler != null)
                handler(type, percentage, msgCode, msgArgs);
        }

        protected void RaiseOperationProgressEvent(CoreProviderProgressNotificationType type, string msgCode, params string[] msgArgs)
        {
            OperationProgressHandler handler = OperationProgress;
            if (handler != null)
                handler(type, msgCode, msgArgs);
        }
    }
}
