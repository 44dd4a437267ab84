/*
 * Starts and stops a waiting state.
 */
namespace CalraVia.SdcComponent.Interfaces
{
    public interface IWaiting
    {
        void StartWait();
        void StopWait();
    }
}
