namespace CalraVia.Protocol.ProtocolManager.BMManager.Common
{
    /// <summary>The extra checks of a BTesu device that appParams.xml may ask for (customCheck/@id).</summary>
    public enum CustomBTEsuCheck
    {
        NONE = 0,
        EXTRA_SERVICE_PACK = 1
    }
}
