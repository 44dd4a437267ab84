namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that runs (polls, draws) only while its step is shown.</summary>
    public interface IStartStop
    {
        bool IsRunning();
        void Start();
        void Stop();
    }
}
