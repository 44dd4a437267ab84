using CalraVia.Core.Resources;

namespace CalraVia.Core.Utils
{
    public static partial class BTUtil
    {
        /// <summary>
        /// The text of the key from the first resource manager that holds it (either may be null);
        /// the key itself if neither does.
        /// </summary>
        public static string GetStringFromMultipleDictionary(string key, TxtResourceManager first, TxtResourceManager second)
        {
            // Called through the base type: the plain GetString(key) of the class itself.
            string text = first == null ? null : ((BTResourceManager)first).GetString(key);
            if (text == null && second != null)
                text = ((BTResourceManager)second).GetString(key);
            return text ?? key;
        }
    }
}
