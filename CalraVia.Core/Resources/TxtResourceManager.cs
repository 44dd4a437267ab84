using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// Resource manager over a text resource file: one "key=value" entry a line,
    /// lines starting with ';' or '#' are comments.
    /// </summary>
    public partial class TxtResourceManager : BTResourceManager
    {
        readonly Dictionary<string, string> _strings = new Dictionary<string, string>();

        public TxtResourceManager(string filePath, string language)
        {
            FilePath = filePath;
            Language = language;
            foreach (string line in File.ReadAllLines(filePath))
            {
                int eq = line.IndexOf('=');
                if (eq <= 0 || line.StartsWith(";") || line.StartsWith("#"))
                    continue;
                _strings[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
            }
        }

        public string FilePath { get; private set; }

        public string Language { get; private set; }

        /// <summary>The text of the key, or null if the file lacks it.</summary>
        public override string GetString(string name)
        {
            return Lookup(name);
        }

        string Lookup(string name)
        {
            string value;
            return _strings.TryGetValue(name, out value) ? value : null;
        }

        /// <summary>The text of the key formatted with args, or null if the file lacks it.</summary>
        public string GetString(string name, params object[] args)
        {
            string value = Lookup(name);
            return value == null || args.Length == 0 ? value : string.Format(value, args);
        }

        public override string GetString(string name, CultureInfo culture)
        {
            return Lookup(name);
        }
    }
}
