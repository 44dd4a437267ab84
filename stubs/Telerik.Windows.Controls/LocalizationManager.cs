// Stand-in for Telerik UI for WPF: the manager that the library's controls ask for their texts; the
// application sets its own through Manager.
namespace Telerik.Windows.Controls
{
    public class LocalizationManager
    {
        public static LocalizationManager Manager { get; set; }

        /// <summary>The text of the key, or null to keep the control's own.</summary>
        public virtual string GetStringOverride(string key)
        {
            return null;
        }
    }
}
