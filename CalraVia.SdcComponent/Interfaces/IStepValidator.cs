namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that may keep the container on its step.</summary>
    public interface IStepValidator
    {
        bool CanMoveToOtherStep();
    }
}
