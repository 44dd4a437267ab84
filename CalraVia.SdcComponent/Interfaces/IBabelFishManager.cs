/*
 * Sets or resets a system address given as a string.
 */
namespace CalraVia.SdcComponent.Interfaces
{
    public interface IBabelFishManager
    {
        void Set61KOSysAddress(string sysAddress);
        void Reset61KOSysAddress();
    }
}
