/*
 * Keeps a static map from culture name to CultureInfo. InitCultureDictionary fills it from a
 * comma-separated list, and GetCulture reads it, so initialization must run before any lookup.
 */
#region using

using System;
using System.Collections.Generic;
using System.Globalization;

#endregion using

namespace CalraVia.GUIDirector.Utilities
{
    internal static class CultureHelper
    {
        private static Dictionary<string, CultureInfo> _dictCulture;

        static CultureHelper()
        {
            _dictCulture = new Dictionary<string, System.Globalization.CultureInfo>();
        }

        internal static void InitCultureDictionary(string cultures)
        {
            if (_dictCulture == null)
                _dictCulture = new Dictionary<string, System.Globalization.CultureInfo>();

            if (string.IsNullOrEmpty(cultures))
                return;

            var cultureArray = cultures.Split(',');

            if (cultureArray == null || cultureArray.Length == 0)
                return;

            foreach (string item in cultureArray)
            {
                // Underscores become hyphens, so "en_US" is built as "en-US"; the resulting Name
                // is the key GetCulture must be given.
                CultureInfo ci = new CultureInfo(item.Replace('_', '-'));
                // Dictionary.Add throws ArgumentException on a duplicate key, so a culture listed
                // twice, or added again by a second call, fails here.
                _dictCulture.Add(ci.Name, ci);
            }
        }

        internal static System.Globalization.CultureInfo GetCulture(string name)
        {
            // The indexer throws KeyNotFoundException for any name not loaded by
            // InitCultureDictionary.
            return _dictCulture[name];
        }
    }
}
