namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that can be told whether it takes values read from the device.</summary>
    public interface IUpdatable
    {
        bool IsUpdatable();

        void SetUpdatable(bool updatable);
    }
}
