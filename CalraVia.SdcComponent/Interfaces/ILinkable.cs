namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that exchanges data and selection with another component (its linked one).</summary>
    public interface ILinkable
    {
        int? GetLinkedComponentId();
        object GetData();
        void SetData(object data);
        void SetSelectedObject(object obj);
    }
}
