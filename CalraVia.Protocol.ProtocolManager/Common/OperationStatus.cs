/*
 * Running or stopped state, sent to listeners of ProtocolManagerContext.OperationStatusChanged.
 */
namespace CalraVia.Protocol.ProtocolManager.Common
{
    public enum OperationStatus
    {
        Stop,
        Running
    }

    public delegate void OperationStatusChangeEventHandler(OperationStatus status);
}
