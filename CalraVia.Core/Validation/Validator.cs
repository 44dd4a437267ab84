using System.Text.RegularExpressions;

namespace CalraVia.Core.Validation
{
    /// <summary>
    /// Syntax checks shared by the validation engine and the parameter editors.
    /// </summary>
    public static partial class Validator
    {
        /// <summary>True if the whole value matches the regular expression.</summary>
        public static bool CheckRegex(string value, string pattern)
        {
            if (value == null || pattern == null)
                return false;
            return Regex.IsMatch(value, "^(?:" + pattern + ")$");
        }

        /// <summary>True for six hexadecimal byte pairs separated by ':' or '-' (one separator throughout).</summary>
        public static bool CheckMacAddress(string macAddress)
        {
            return macAddress != null && Regex.IsMatch(macAddress, "^[0-9A-Fa-f]{2}([:-])[0-9A-Fa-f]{2}(\\1[0-9A-Fa-f]{2}){4}$");
        }

        /// <summary>True for an open password of five digits (the form of the plant's default open password).</summary>
        public static bool CheckOpenPassword(string password)
        {
            return password != null && Regex.IsMatch(password, "^[0-9]{5}$");
        }
    }
}
