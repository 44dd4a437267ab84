namespace CalraVia.Protocol.ProtocolManager.GUI.Internationalization
{
    /// <summary>An object whose texts come from the protocol manager's resources.</summary>
    public interface LocalizedObj
    {
        void Localize();
    }
}
