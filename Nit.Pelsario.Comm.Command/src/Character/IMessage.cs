namespace Nit.Pelsario.Comm.Character
{
    /// <summary>
    /// Message interface of the Character dialect: the Command one.
    /// </summary>
    public interface IMessage : Command.IMessage, IParse
    {
    }
}
