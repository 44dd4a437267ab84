namespace CalraVia.Protocol.ProtocolManager.Common
{
    /// <summary>How the user left the wizard: confirmed (OK) or not yet/cancelled (Confirm).</summary>
    public enum OKCancelMode
    {
        Confirm,
        OK
    }
}
