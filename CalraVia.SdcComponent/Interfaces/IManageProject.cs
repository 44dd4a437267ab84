namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that manages the project: the container counts it among the project managers and the validable components.</summary>
    public interface IManageProject
    {
    }
}
