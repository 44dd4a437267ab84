namespace CalraVia.Protocol.ProtocolManager.Common
{
    /// <summary>Error codes of the protocol manager itself (resource keys "err.NAME").</summary>
    public enum ProtocolManagerErrorCodes
    {
        PROTOCOL_PROVIDER_NOT_SELECTED = 1,
        PROTOCOL_PROVIDER_NOT_FOUND,
        OPERATION_NOT_SUPPORTED
    }
}
