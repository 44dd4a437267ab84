/*
 * Turns the plugin declarations of the configuration into definitions keyed by type, and builds
 * plugin objects from them by reflection. The constructor reads the plugin nodes once.
 * GetPluginDefinition looks a declared type up. CreatePlugin loads the declared assembly and calls
 * the class's three-dictionary constructor, and it reports failure through its return value and
 * its out exception instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;

namespace CalraVia.GUI.Plugins.Common.Reflection
{
    /// <summary>
    /// Knows the declared plugins and creates them: loads the plugin's assembly from the plugins
    /// folder and builds its class with the caller's, the use's and the call's parameters.
    /// </summary>
    public class PluginReflectionHelper
    {
        /// <summary>
        /// The folder that each definition's relative assembly file is combined with when a plugin
        /// is created.
        /// </summary>
        private readonly string _folder;
        private readonly Dictionary<string, PluginDefinition> _definitions = new Dictionary<string, PluginDefinition>();

        public PluginReflectionHelper(string folder, XmlNodeList pluginNodes)
        {
            _folder = folder;
            // A node that lacks type, assembly or class makes Attribute throw, so no helper is
            // built from a partial list of declarations.
            foreach (XmlNode node in pluginNodes)
            {
                var definition = new PluginDefinition(Attribute(node, "type"), Attribute(node, "assembly"), Attribute(node, "class"));
                // Keyed by the type attribute: a later node with the same type replaces the
                // earlier definition.
                _definitions[definition.Type] = definition;
            }
        }

        private static string Attribute(XmlNode node, string name)
        {
            if (node.Attributes[name] == null)
                throw new ArgumentException(string.Format("The plugin attribute '{0}' is mandatory", name));
            return node.Attributes[name].Value;
        }

        public PluginDefinition GetPluginDefinition(string type)
        {
            PluginDefinition definition;
            // An undeclared type throws instead of returning null.
            if (!_definitions.TryGetValue(type, out definition))
                throw new ArgumentException(string.Format("The plugin '{0}' is not declared", type));
            return definition;
        }

        /// <summary>
        /// Creates the plugin: its class takes a constructor (Dictionary callerParameters,
        /// Dictionary&lt;string, string&gt; pluginParameters, Dictionary callParameters).
        /// </summary>
        public bool CreatePlugin(PluginInstance instance, Dictionary<string, object> callerParameters, out object plugin,
                                 out Exception exception, Dictionary<string, object> callParameters)
        {
            plugin = null;
            exception = null;
            try
            {
                string path = Path.Combine(_folder, instance.Definition.Assembly);
                // If a file exists under the plugins folder, the assembly is loaded by that path;
                // otherwise the assembly attribute is passed to Assembly.Load as an assembly name.
                Assembly assembly = File.Exists(path) ? Assembly.LoadFrom(path) : Assembly.Load(instance.Definition.Assembly);
                // Passing true makes a missing class throw here instead of returning null, so the
                // catch below reports it.
                Type type = assembly.GetType(instance.Definition.ClassName, true);
                // The three dictionaries are matched by position to the constructor. A class
                // without such a constructor throws MissingMethodException, which is caught below.
                plugin = Activator.CreateInstance(type, callerParameters, instance.Parameters, callParameters);
                // An object of any other class is still returned in plugin, but the call reports
                // false.
                return plugin is PluginManagerBase;
            }
            catch (Exception ex)
            {
                // An exception thrown inside the plugin's own constructor arrives wrapped in
                // TargetInvocationException, so the inner exception is reported to give the caller
                // the plugin's own error.
                exception = ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex;
                return false;
            }
        }
    }
}
