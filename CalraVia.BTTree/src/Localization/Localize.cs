namespace CalraVia.BTTree.Localization
{
    using System;
    using System.Globalization;
    using System.IO;
    using System.Reflection;
    using CalraVia.Core.Resources;
    using CalraVia.Core.Utils;

    /// <summary>
    /// Texts of the tree: the caller's resources first (Master), then the tree's own file
    /// BTTree.Resources/BTTree.strings.&lt;language&gt;.resources beside the assembly.
    /// </summary>
    internal static class Localize
    {
        private const String ResourcesName = "BTTree.Resources";
        private const String DefaultLanguage = "en";

        internal static TxtResourceManager Master { get; set; }

        internal static TxtResourceManager BttreeResourceManager { get; private set; }

        internal static String LanguageCode { get; set; }

        /// <summary>Opens the tree's texts of the language, or the English ones if it has none.</summary>
        internal static void CreateResourceManager(String langCode)
        {
            String folder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            String baseName = String.Format("BTTree.strings.{0}", langCode);
            if (!LanguageManager.ContainsResource(ResourcesName, baseName + ".resources", folder))
                baseName = String.Format("BTTree.strings.{0}", DefaultLanguage);
            BttreeResourceManager = LanguageManager.InitLanguage(ResourcesName, baseName, langCode, folder);
        }

        internal static String GetString(String key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, Master, BttreeResourceManager);
        }

        internal static bool IsRtlLanguage()
        {
            return BTUtil.IsRtlLanguage(LanguageCode);
        }
    }
}
