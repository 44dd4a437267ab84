using System.Collections;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.Plugins.Common
{
    /// <summary>
    /// Base of a plugin: an external editor of one value, shown as a dialog. The editor hands the
    /// value in and out either as a list of values or as XML data.
    /// </summary>
    public abstract class PluginManagerBase
    {
        /// <summary>Theme that the plugins' dialogs apply.</summary>
        public static BTThemeParser ThemeParser { get; set; }

        /// <summary>Shows the plugin's dialog.</summary>
        public abstract void Show();

        /// <summary>How the dialog was closed.</summary>
        public abstract Response GetResponse();

        /// <summary>The text that describes the current value.</summary>
        public abstract string GetDescription();

        public abstract ArrayList GetValues();

        public abstract void SetValues(ArrayList values);

        public abstract string GetXmlData();

        public abstract void SetXmlData(string data);
    }
}
