using System;
using CalraVia.Core.Misc;
using CalraVia.GUI.Plugins.Common;
using CalraVia.GUI.Plugins.Common.Reflection;
using System.Xml;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Entity that contains a plugin
    /// </summary>
    internal class PluginContent:Content
    {
		internal PluginManagerBase Plugin { get; set; }


		internal string PluginDescription
		{
			get
			{
				if (Plugin == null)
				{
					return "";
				}
				return Plugin.GetDescription();
			}
			set
			{
		
			}
		}

        /// <summary>
        /// Gets or sets the plugin instance
        /// </summary>
        /// <value>The plugin instance.</value>
        internal PluginInstance PluginInstance { get; set; }
        /// <summary>
        /// Gets or sets the plugin node.
        /// </summary>
        /// <value>The plugin node.</value>
        internal XmlNode PluginNode { get; set; }
        /// <summary>
        /// Gets or sets the type of the plugin.
        /// </summary>
        /// <value>The type of the plugin.</value>
        internal string PluginTypeString { get; set; }

       /// <summary>
       /// Initializes a new instance of the <see cref="PluginContent" /> class.
       /// </summary>
        internal PluginContent()
        {
            Type = ModelEntityType.Plugin;
        }

        #region Overrides of Content

        internal override Content Clone()
        {
            PluginContent clone = new PluginContent();
            CloneCommonFields(clone);
            clone.PluginInstance = PluginInstance;
            clone.PluginTypeString = PluginTypeString;
            clone.Type = Type;
            clone.PluginNode = PluginNode;
            return clone;
        }
        #endregion
    }
}
