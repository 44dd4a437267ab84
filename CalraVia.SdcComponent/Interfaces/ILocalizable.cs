/*
 * Receives a list of localization strings.
 */
using System.Collections.Generic;

namespace CalraVia.SdcComponent.Interfaces
{
    public interface ILocalizable
    {
        void SetLocalizationString(List<string> locStrings);
    }
}
