using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Character
{
    /// <summary>
    /// Base of the messages written in the Character dialect (audio tracks, font characters):
    /// a Command message, so the registry and the link handle it as any other.
    /// </summary>
    public class Message : Command.Message, IMessage, IParse
    {
    }
}
