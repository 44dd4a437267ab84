using System.Collections.Generic;
using System.Xml;

namespace CalraVia.GUI.Plugins.Common.Reflection
{
    /// <summary>One use of a plugin: its definition and the parameters (&lt;par name="…" value="…"/&gt;) of the use.</summary>
    public class PluginInstance
    {
        public PluginInstance(PluginDefinition definition, XmlNodeList pars, PluginReflectionHelper helper)
        {
            Definition = definition;
            Id = definition.Type;
            Parameters = new Dictionary<string, string>();
            if (pars != null)
                foreach (XmlNode par in pars)
                    if (par.Attributes["name"] != null)
                        Parameters[par.Attributes["name"].Value] = par.Attributes["value"] != null ? par.Attributes["value"].Value : par.InnerText;
        }

        public PluginDefinition Definition { get; private set; }

        public string Id { get; private set; }

        public Dictionary<string, string> Parameters { get; private set; }

        /// <summary>True when the value goes through SetValues/GetValues instead of the XML data.</summary>
        public bool PluginUseSetValues { get; set; }
    }
}
