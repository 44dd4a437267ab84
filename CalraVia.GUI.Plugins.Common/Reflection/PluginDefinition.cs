namespace CalraVia.GUI.Plugins.Common.Reflection
{
    /// <summary>A plugin that the configuration declares: &lt;plugin type="…" assembly="….dll" class="…"/&gt;.</summary>
    public class PluginDefinition
    {
        public PluginDefinition(string type, string assembly, string className)
        {
            Type = type;
            Assembly = assembly;
            ClassName = className;
        }

        public string Type { get; private set; }

        /// <summary>The plugin's assembly file, relative to the plugins folder.</summary>
        public string Assembly { get; private set; }

        /// <summary>Full name of the class, a PluginManagerBase.</summary>
        public string ClassName { get; private set; }
    }
}
