using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.Plugins.Common
{
    /// <summary>The base of the plug-ins of the GUI; they all take the application's theme.</summary>
    public abstract partial class PluginManagerBase
    {
        public static BTThemeParser ThemeParser { get; set; }
    }
}
