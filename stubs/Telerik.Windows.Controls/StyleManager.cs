// Stand-in for Telerik UI for WPF: holds the theme that the application chose for the library's controls.
namespace Telerik.Windows.Controls
{
    public static class StyleManager
    {
        public static Theme ApplicationTheme { get; set; }
    }
}
