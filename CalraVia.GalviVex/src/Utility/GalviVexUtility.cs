/*
 * Groups stateless helpers. These build a GalviVex resource manager for a language code and map
 * type names from text to ModelEntityType. They also reduce validation severities to entity
 * statuses, package the global language and logging settings for plugins, and strip tab-page and
 * item segments from XPath strings. Only GetPluginParametersFromCaller reads shared state, and it
 * reads it from BELVENEXAttributes at call time.
 */
namespace CalraVia.GalviVex.Utility
{
    using CalraVia.GalviVex.Model;
    using CalraVia.Core.Resources;
    using CalraVia.Core.Validation;
    using ProjectsValidity = CalraVia.Core.Validation.ProjectsValidity;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Reflection;

    internal static class GalviVexUtility
    {
        /// <summary>
        /// Uses the same resource name, file pattern and assembly directory as Localize, but leaves
        /// TextID at whatever the manager already holds.
        /// </summary>
        internal static TxtResourceManager CreateResourceManager(string langCode)
        {
            return LanguageManager.InitLanguage("GalviVex.Resources", string.Format("GalviVex.strings.{0}", langCode), langCode, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        }

        internal static ModelEntityType ConvertType(string type)
        {
            // Matching ignores case and surrounding spaces, so " Int " maps to Int. A null type
            // throws at ToLower.
            switch (type.ToLower().Trim())
            {
                case "int":
                    return ModelEntityType.Int;

                case "float":
                    return ModelEntityType.Float;

                case "string":
                    return ModelEntityType.String;

                case "date":
                    return ModelEntityType.Date;

                case "time":
                    return ModelEntityType.Time;

                case "datetime":
                    return ModelEntityType.DateTime;

                case "list":
                    return ModelEntityType.List;

                case "taglist":
                    return ModelEntityType.TagList;

                case "numericlist":
                    return ModelEntityType.NumericList;

                case "pwdopen":
                    return ModelEntityType.PwdOpen;

                case "plugin":
                    return ModelEntityType.Plugin;

                case "numericrange":
                    return ModelEntityType.NumericRange;

                case "trackbar":
                    return ModelEntityType.TrackBar;

                // Both spellings map to ResString.
                case "resstring":
                case "restring":
                    return ModelEntityType.ResString;

                case "counter":
                    return ModelEntityType.Counter;

                case "hvacaddress":
                    return ModelEntityType.HVACAddress;
            }
            // An unknown name yields Undefined instead of an exception.
            return ModelEntityType.Undefined;
        }

        internal static EntityStatus ConvertSeverityToEntityStatus(ProjectsValidity.Severity severity)
        {
            // Warning maps to Warning, error and fatal both map to Error, and any other severity
            // maps to Ok.
            switch (severity)
            {
                case ProjectsValidity.Severity.warning:
                    return EntityStatus.Warning;

                case ProjectsValidity.Severity.error:
                case ProjectsValidity.Severity.fatal:
                    return EntityStatus.Error;
            }
            return EntityStatus.Ok;
        }

        internal static Dictionary<string, object> GetPluginParametersFromCaller()
        {
            // The values are read when this is called, so a dictionary built before a settings
            // change keeps the old values.
            return new Dictionary<string, object>
            {

                { "language", BELVENEXAttributes.LangCode },
                { "textId", BELVENEXAttributes.TextId },
                { "logLevel", BELVENEXAttributes.LogLevel }
            };
        }

        /// <summary>
        /// A segment is dropped when it begins with "tabPage" or "item", so
        /// "tabPage1/item2/node/leaf" becomes "node/leaf".
        /// </summary>
        internal static string GetXPathWithoutTabAndItem(string inXpath)
        {
            if (string.IsNullOrEmpty(inXpath))
            {
                // Null or empty input is returned unchanged.
                return inXpath;
            }
            string[] strArray = inXpath.Split(new char[] { '/' });
            string str = string.Empty;
            bool flag = false;
            foreach (string str2 in strArray)
            {
                if (!str2.StartsWith("tabPage") && !str2.StartsWith("item"))
                {
                    // The flag marks that a segment has already been kept, so a slash goes only
                    // between kept segments. A leading empty segment still counts as kept, so
                    // "/tabPage1/a" becomes "/a".
                    str = flag ? string.Format("{0}/{1}", str, str2) : str2;
                    flag = true;
                }
            }
            return str;
        }
    }
}
