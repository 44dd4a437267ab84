namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that the inner button bar of the wizard drives.</summary>
    public interface IBTGuiButton
    {
        void Copy();
        void Cut();
        void Paste();
        void Prev();
        void Next();
        void Up();
        void Down();
        void Rearrange();
        void ChangeSkin();
    }
}
