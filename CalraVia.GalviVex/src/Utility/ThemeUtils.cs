using CalraVia.GUI.Template.v2;

namespace CalraVia.GalviVex.Utility
{
    /// <summary>
    /// Classe di utility per working con i temi
    /// </summary>
    internal static class ThemeUtils
    {
        private static BTThemeParser _themeParser;

        internal static void SetThemeParser(BTThemeParser themeParser)
        {
            _themeParser = themeParser;
        }

        internal static void ApplyTheme(object obj)
        {
            if (_themeParser != null)
                _themeParser.ApplyTheme(obj);
        }
    }
}
