namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// FT of a frame.
    /// </summary>
    public enum CommandType : byte
    {
        Execute = Message.EXECUTE,
        Ask = Message.ASK,
        Response = Message.RESPONSE,
    }
}
