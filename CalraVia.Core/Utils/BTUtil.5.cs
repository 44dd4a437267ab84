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
            string text = first == null ? null : first.GetString(key);
            if (text == null && second != null)
                text = second.GetString(key);
            return text ?? key;
        }
    }
}
