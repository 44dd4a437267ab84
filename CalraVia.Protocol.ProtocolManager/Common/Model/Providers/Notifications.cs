using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.Providers
{
    /// <summary>Kinds of status notification that a provider sends to the GUI.</summary>
    public enum CoreGUINotificationType
    {
        Continue,
        OperationProgressChanged,
        Processing,
        OperationInfo,
        OperationProgress,
        CloseGUI
    }

    /// <summary>Kinds of entry that a provider adds to the operation list.</summary>
    public enum CoreProviderProgressNotificationType
    {
        OperationInit,
        OperationMessage,
        OperationSuccess,
        OperationError,
        OperationSkipped
    }

    public delegate void ReportStatusChangeHandler(CoreGUINotificationType operationType, int percentage, string msgCode, string[] msgArgs);

    public delegate void OperationProgressHandler(CoreProviderProgressNotificationType typeSent, string msgCode, string[] msgArgs);

    /// <summary>An event of a provider for the host: an id and its named values.</summary>
    public delegate void ProviderEventHandler(string id, Dictionary<string, object> pars);
}
