/*
 * Creates the application's theme parser lazily on first access; it is then used to apply themes
 * to objects and is disposed at the end. The first read of ThemeParser also hands the parser to
 * PluginManagerBase and sets the Telerik StyleManager application theme from it, so both are set
 * only once something first reads the property.
 */
using System.IO;
using System.Reflection;
using CalraVia.GUI.CommonComponents;
using CalraVia.GUI.Plugins.Common;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIMasterCommon;
using Telerik.Windows.Controls;

namespace CalraVia.GUIDirector.Utilities
{
    static class ThemeHelper
    {
        const string _themeZipFileName = "theme.zip";
        private static BTThemeParser _themeParser = null;
        internal static BTThemeParser ThemeParser
        {
            get
            {
                // The parser gets the log folder, the theme zip name, the executing assembly's
                // directory and the resource folder, with the current log level cast to short.
                if (_themeParser == null)
                {
                    short logLevel = (short)LogHelper.GetLogLevel();
                    _themeParser = BTThemeParser.CreateInstance(AppAttributes.SoftwareFriendlyName, AppFolderManager.GetFolder(FolderTypes.Log), _themeZipFileName,
                        Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), AppFolderManager.GetFolder(FolderTypes.Resource), 
                        logLevel, LogComponentLevels.Debug);
                    PluginManagerBase.ThemeParser = _themeParser;
                    StyleManager.ApplicationTheme = CommonComponentsHelperWpf.ConvertTelerikTheme(_themeParser.GetTelerikApplicationTheme);
                }

                return _themeParser;
            }
        }

        internal static void ApplyTheme(object obj)
        {
            ThemeParser.ApplyTheme(obj);
        }

        internal static void DisposeTheme()
        {
            // Does nothing if ThemeParser was never read.
            if (_themeParser != null)
                _themeParser.Dispose();
        }
    }
}
