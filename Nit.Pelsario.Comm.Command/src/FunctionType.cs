namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// FT of a frame (older name set).
    /// </summary>
    public enum FunctionType : byte
    {
        Execute = Message.EXECUTE,
        Read = Message.ASK,
        ResponsePositive = Message.RESPONSE,
    }
}
