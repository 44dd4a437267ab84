namespace Nit.Pelsario.Comm.Character
{
    /// <summary>
    /// Frame-fields interface of the Character dialect: the Command one.
    /// </summary>
    public interface IParse : Command.IParse
    {
    }
}
