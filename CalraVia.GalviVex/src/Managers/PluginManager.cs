/*
 * Creates plugin objects for the plugin entities of a model and moves values between those
 * entities and their plugins. CreatePlugin gathers the project XML and several paths into a
 * dictionary of named parameters, asks PluginsHelper to build the plugin, and turns any failure
 * into a BTException. The two public InitPluginsUtility overloads select plugin entities, either
 * all of them or those matching a list of ids, and pass them to the private overload. That
 * overload builds a plugin for each entity with PluginContent and then loads the entity's value
 * into it through SetPluginValue. GetPluginValue reads the value back, and PluginUseSetValues
 * chooses between the list form and the XML form.
 */
using System;
using System.Collections.Generic;
using CalraVia.GUI.Plugins.Common;
using CalraVia.GUI.Plugins.Common.Reflection;
using CalraVia.GalviVex.Model;
using System.Xml;
using System.Collections;
using CalraVia.GalviVex.Utility;
using CalraVia.Core.Exceptions;
using System.IO;

namespace CalraVia.GalviVex.Managers
{
	internal static class PluginManager
	{
		/// <summary>
		/// When InitPluginsUtility calls this method, pluginNode receives the entity's absolute
		/// path.
		/// </summary>
		internal static PluginManagerBase CreatePlugin(PluginInstance pluginInstance, XmlDocument projectXml, string pluginNode,
													   string basePath, string workingFolder, string dir, string tmpFolder)
		{
			// The plugin receives these values by name. For example, workingFolder "C:\w" with dir
			// "a" gives a dirPath of "C:\w\a", while a null or empty dir gives an empty dirPath.
			var plugParameters = new Dictionary<string, object>
				{
					{"project", projectXml},
					{"pluginNode", pluginNode},
					{"basePath", basePath},
					{"workingFolder", workingFolder},
					{"dirPath", string.IsNullOrEmpty(dir) ? string.Empty : Path.Combine(workingFolder, dir)},
					{"tmpFolder", tmpFolder}
				};

			object pluginGeneric;
			Exception ex;
			// On failure, a BTException reported by the helper is rethrown as it is. Any other
			// exception, or a null one, is replaced by a generic BTException that names the plugin
			// id.
			if (!BELVENEXAttributes.PluginsHelper.CreatePlugin(pluginInstance, GalviVexUtility.GetPluginParametersFromCaller(), out pluginGeneric, out ex, plugParameters))
			{
				if (ex is BTException)
				{
					throw ex;
				}
				throw new BTException(string.Format("Unable to load plugin {0}", pluginInstance.Id));
			}

			// The "as" cast returns null instead of throwing when the created object is not a
			// PluginManagerBase.
			return pluginGeneric as PluginManagerBase;
		}

		internal static void InitPluginsUtility(Entities model, List<string> pids, XmlDocument projectXml, string basePath, string workingFolder, string tmpFolder)
		{
			// Only plugin parameters whose ids appear in pids are returned. They are converted to
			// the ModelEntity list that the private overload expects.
			List<Parameter> plugins = model.GetParameters(ModelEntityType.Plugin, pids);

			InitPluginsUtility(GetModelEntityListFromParameterList(plugins), projectXml, basePath, workingFolder, tmpFolder);
		}

		internal static void InitPluginsUtility(Entities model, XmlDocument projectXml, string basePath, string workingFolder, string tmpFolder)
		{
			List<ModelEntity> plugins = model.GetEntities(ModelEntityType.Plugin);
			InitPluginsUtility(plugins, projectXml, basePath, workingFolder, tmpFolder);
		}

		internal static void SetPluginValue(ModelEntity ntt)
		{
			// Entities without PluginContent and entities whose plugin was never created are left
			// untouched.
			if (!(ntt.Content is PluginContent))
			{
				return;
			}
			PluginContent plContent = ntt.Content as PluginContent;
			if (plContent.Plugin == null)
			{
				return;
			}

			// The two modes pass the same value in different forms: SetValues receives a
			// one-element list holding the value, and SetXmlData receives the value itself.
			if (plContent.PluginInstance.PluginUseSetValues)
			{
				ArrayList arrVals = new ArrayList { ntt.Value };
				plContent.Plugin.SetValues(arrVals);

			}
			else
			{
				plContent.Plugin.SetXmlData(ntt.Value);
			}
		}

		internal static string GetPluginValue(ModelEntity ntt)
		{
			try
			{
				// Non-plugin entities give null. In the SetValues mode, a null result or a result
				// without exactly one element gives an empty string, and a single element that is
				// not a string raises a BTException.
				if (!(ntt.Content is PluginContent))
				{
					return null;
				}

				PluginContent plContent = ntt.Content as PluginContent;
				string id = plContent.PluginInstance.Id;
				if (plContent.PluginInstance.PluginUseSetValues)
				{
					ArrayList vals = plContent.Plugin.GetValues();

					if (vals == null || vals.Count != 1)
					{
						return string.Empty;
					}

					if (vals == null || vals.Count != 1)
					{
						throw new BTException(string.Format("The plugin {0} must return one value", id));
					}
					if (vals[0] is string)
					{
						return vals[0] as string;
					}
					throw new BTException(string.Format("The plugin {0} must return a string value", id));
				}
				return plContent.Plugin.GetXmlData();
			}
			catch (Exception ex)
			{
				if (ex is BTException)
				{
					throw ex;
				}
				throw new BTException(string.Format("Unable get plugin value"));
			}
		}

		private static List<ModelEntity> GetModelEntityListFromParameterList(List<Parameter> parameters)
		{
			// A null list stays null and an empty list gives a new empty list. Otherwise each
			// Parameter is added in order, which compiles only because a Parameter is a
			// ModelEntity.
			if (parameters == null)
			{
				return null;
			}

			if (parameters.Count == 0)
			{
				return new List<ModelEntity>();
			}

			List<ModelEntity> entities = new List<ModelEntity>();
			parameters.ForEach(entities.Add);

			return entities;
		}

		private static void InitPluginsUtility(ICollection<ModelEntity> pluginEntities, XmlDocument projectXml, string basePath, string workingFolder, string tmpFolder)
		{
			// The plugin must be assigned before SetPluginValue runs, because that method returns
			// early when Plugin is null. Entities without PluginContent are skipped.
			if (pluginEntities == null || pluginEntities.Count == 0)
			{
				return;
			}

			foreach (ModelEntity ntt in pluginEntities)
			{
				if (!(ntt.Content is PluginContent))
				{
					continue;
				}
				PluginContent plContent = ntt.Content as PluginContent;

				plContent.Plugin = CreatePlugin(plContent.PluginInstance, projectXml, ntt.GetAbsolutePath(), basePath, workingFolder, ntt.Dir, tmpFolder);
				SetPluginValue(ntt);
			}
		}
	}
}
