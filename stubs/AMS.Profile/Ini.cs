// Stand-in for the AMS.Profile library (its Ini class calls kernel32, absent here):
// reads and writes an ini file in managed code, with only the members the project calls.
using System;
using System.Collections.Generic;
using System.IO;

namespace AMS.Profile
{
    public class Ini
    {
        private readonly string _name;

        public Ini(string fileName)
        {
            _name = fileName;
        }

        /// <summary>The value of the entry, or null if the section or entry is missing.</summary>
        public object GetValue(string section, string entry)
        {
            List<string> lines = ReadLines();
            int index = FindEntry(lines, section, entry);
            // The value is returned with any surrounding quotes kept, unlike the AMS.Profile Ini,
            // which reads through the Windows profile API and strips a pair of quotes around the
            // value.
            return index < 0 ? null : lines[index].Substring(lines[index].IndexOf('=') + 1).Trim();
        }

        public bool GetValue(string section, string entry, bool defaultValue)
        {
            object value = GetValue(section, entry);
            bool result;
            if (value == null)
                return defaultValue;
            if (bool.TryParse((string)value, out result))
                return result;
            int number;
            return int.TryParse((string)value, out number) ? number != 0 : defaultValue;
        }

        public bool HasEntry(string section, string entry)
        {
            return FindEntry(ReadLines(), section, entry) >= 0;
        }

        /// <summary>Writes the entry to the file, adding the section if it is missing.</summary>
        public void SetValue(string section, string entry, object value)
        {
            List<string> lines = ReadLines();
            // A null value is written here as an empty entry ("entry="), whereas the AMS.Profile
            // SetValue removes the entry when it is given null.
            string line = entry + "=" + Convert.ToString(value);
            int index = FindEntry(lines, section, entry);
            if (index >= 0)
                lines[index] = line;
            else
            {
                int sectionIndex = lines.FindIndex(l => IsSection(l, section));
                if (sectionIndex < 0)
                {
                    lines.Add("[" + section + "]");
                    lines.Add(line);
                }
                else
                {
                    int end = sectionIndex + 1;
                    while (end < lines.Count && !lines[end].TrimStart().StartsWith("["))
                        end++;
                    while (end > sectionIndex + 1 && lines[end - 1].Trim().Length == 0)
                        end--;
                    lines.Insert(end, line);
                }
            }
            File.WriteAllLines(_name, lines);
        }

        List<string> ReadLines()
        {
            return File.Exists(_name) ? new List<string>(File.ReadAllLines(_name)) : new List<string>();
        }

        static bool IsSection(string line, string section)
        {
            string trimmed = line.Trim();
            return trimmed.StartsWith("[") && trimmed.EndsWith("]")
                && string.Equals(trimmed.Substring(1, trimmed.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase);
        }

        static int FindEntry(List<string> lines, string section, string entry)
        {
            bool inSection = false;
            for (int i = 0; i < lines.Count; i++)
            {
                string trimmed = lines[i].Trim();
                if (trimmed.StartsWith("["))
                    inSection = IsSection(trimmed, section);
                else if (inSection && trimmed.IndexOf('=') > 0
                    && string.Equals(trimmed.Substring(0, trimmed.IndexOf('=')).Trim(), entry, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }
    }
}
