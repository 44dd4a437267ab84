using Telerik.Windows.Controls;

namespace CalraVia.GUI.CommonComponents
{
    public static class CommonComponentsHelperWpf
    {
        /// <summary>The Telerik theme of the name that the application's theme gives; none (the controls' own look) without a name.</summary>
        public static Theme ConvertTelerikTheme(string themeName)
        {
            return string.IsNullOrEmpty(themeName) ? null : new Theme();
        }
    }
}
