using CalraVia.Core.Resources;
using Telerik.Windows.Controls;

namespace CalraVia.GUI.CommonComponents.TelerikComponentLocalization
{
    /// <summary>Gives the Telerik controls the texts of the application's resources, by the same keys.</summary>
    public class TelerikComponentsLocalization : LocalizationManager
    {
        private readonly TxtResourceManager _resourceManager;

        public TelerikComponentsLocalization(TxtResourceManager resourceManager)
        {
            _resourceManager = resourceManager;
        }

        public override string GetStringOverride(string key)
        {
            return _resourceManager.GetString(key) ?? base.GetStringOverride(key);
        }
    }
}
