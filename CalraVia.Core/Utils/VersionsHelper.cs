using System;

namespace CalraVia.Core.Utils
{
    public static partial class VersionsHelper
    {
        /// <summary>The version written as "vv.rr.bb" (fewer parts are 0; text around the numbers is left out).</summary>
        public static Version GetVersion(string version)
        {
            string[] parts = (version ?? string.Empty).Trim().Split('.');
            var numbers = new int[3];
            for (int i = 0; i < numbers.Length && i < parts.Length; i++)
            {
                string digits = new string(Array.FindAll(parts[i].ToCharArray(), char.IsDigit));
                int.TryParse(digits, out numbers[i]);
            }
            return new Version(numbers[0], numbers[1], numbers[2]);
        }
    }
}
