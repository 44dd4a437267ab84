// Stand-in for Telerik UI for WPF: the texts of the library's controls; an application's manager replaces them by key.
namespace Telerik.Windows.Controls
{
    public class LocalizationManager
    {
        public static LocalizationManager Manager { get; set; }

        /// <summary>The text of the key; null leaves the control's own text.</summary>
        public virtual string GetStringOverride(string key)
        {
            return null;
        }

        public static string GetString(string key)
        {
            return Manager == null ? null : Manager.GetStringOverride(key);
        }
    }
}
