/*
 * Resets the implementer's style to its default.
 */
namespace CalraVia.SdcComponent.Interfaces
{
    public interface IStyle
    {
        void ResetStyleToDefault();
    }
}
