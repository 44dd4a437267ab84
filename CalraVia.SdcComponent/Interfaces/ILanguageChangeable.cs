/*
 * Switches to a language code with a new master resource manager.
 */
using CalraVia.Core.Resources;

namespace CalraVia.SdcComponent.Interfaces
{
    public interface ILanguageChangeable
    {
        void ChangeLanguage(string langCode, TxtResourceManager newMasterRes);
    }
}
