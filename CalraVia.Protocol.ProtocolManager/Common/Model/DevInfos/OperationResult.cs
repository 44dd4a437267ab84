/*
 * Outcome of one operation; NotExecuted is zero, so a fresh operation's OpResult starts there.
 */
namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    public enum OperationResult
    {
        NotExecuted = 0,
        OK,
        KO,
        Skipped
    }
}
