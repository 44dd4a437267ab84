namespace CalraVia.Protocol.ProtocolManager.BMManager.Common
{
    /// <summary>
    /// A bootloader tool that can tell whether a device is in boot mode: Init answers with
    /// another code than the "not connected" one when the bootloader is there.
    /// </summary>
    public interface IBootModeDetectable
    {
        int Init(string vid, string pid, string deviceGuid, int? comPortNum);
        int GetNotConnectedIntCode();
        bool Close();
    }
}
