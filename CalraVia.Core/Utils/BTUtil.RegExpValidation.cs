using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace CalraVia.Core.Utils
{
    public static partial class BTUtil
    {
        /// <summary>
        /// True if every character of the value matches one of the patterns (the characters a
        /// device can show); invalid gets the characters that match none.
        /// </summary>
        public static bool DoRegExpValidation(string value, List<string> patterns, out string invalid)
        {
            invalid = new string((value ?? "").Where(c => !patterns.Any(p => Regex.IsMatch(c.ToString(), p))).Distinct().ToArray());
            return invalid.Length == 0;
        }
    }
}
