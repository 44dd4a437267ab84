using System.IO;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// Finds and opens the text resources of a language: the file
    /// &lt;folder&gt;/&lt;resourcesName&gt;/&lt;baseName&gt;.resources (for example
    /// GUIMaster.Resources/GUIMaster.strings.en.resources beside the executable).
    /// A language without its file opens the English one.
    /// </summary>
    public static partial class LanguageManager
    {
        const string DefaultLanguage = "en";

        public static TxtResourceManager InitLanguage(string resourcesName, string baseName, string languageCode, string folder)
        {
            string path = Path.Combine(Path.Combine(folder, resourcesName), baseName + ".resources");
            if (!File.Exists(path) && baseName.EndsWith("." + languageCode))
                path = Path.Combine(Path.Combine(folder, resourcesName),
                    baseName.Substring(0, baseName.Length - languageCode.Length) + DefaultLanguage + ".resources");
            if (!File.Exists(path))
                throw new FileNotFoundException("Text resource not found", path);
            return new TxtResourceManager(path, languageCode);
        }

        public static bool ContainsResource(string resourcesName, string fileName, string folder)
        {
            return File.Exists(Path.Combine(Path.Combine(folder, resourcesName), fileName));
        }
    }
}
