/*
 * Checks whether an INI stream holds a given key set to an exact value.
 */
using System.IO;
using System.Linq;
using CalraVia.RulesEngine;

namespace CalraVia.GUIDirector.Model.Conversion
{
    internal class IniControl : ConversionControl
    {
        internal string Key { get; set; }
        internal string Value { get; set; }

        internal bool Check(FileStream fileStream)
        {
            try
            {
                IniDocument doc = new IniDocument(fileStream);
                var iniContent = doc.Content;
                // True when any entry of the parsed content maps Key to exactly Value, compared
                // ordinally and case-sensitively. A parse error or any other exception yields
                // false instead of propagating.
                return iniContent.Any(kvp =>
                                      kvp.Value.ContainsKey(Key) &&
                                      kvp.Value[Key] == Value);
            } catch
            {
                return false;
            }
        }
    }
}
