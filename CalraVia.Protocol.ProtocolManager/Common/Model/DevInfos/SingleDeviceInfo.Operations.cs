/*
 * Appends to the Operations list that the main constructor creates; the same operation can be
 * added twice.
 */
namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    public partial class SingleDeviceInfo
    {
        public void AddOperation(ProtocolOperationInfo operation)
        {
            Operations.Add(operation);
        }
    }
}
