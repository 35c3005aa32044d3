// Stand-in for AMS.Profile (not served by NuGet): reads entries of an INI file, the members that
// PropPublisher's options loader calls.
using System;
using System.IO;

namespace AMS.Profile
{
    public class Ini
    {
        public Ini(string fileName) => Name = fileName;

        public string Name { get; }

        /// <summary>The entry's text in the section, or null when the file, section or entry is missing.</summary>
        public object GetValue(string section, string entry)
        {
            if (!File.Exists(Name)) return null;
            string current = null;
            foreach (string raw in File.ReadAllLines(Name))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                    current = line.Substring(1, line.Length - 2).Trim();
                else if (line.Contains("=") && string.Equals(current, section, StringComparison.OrdinalIgnoreCase)
                         && string.Equals(line.Substring(0, line.IndexOf('=')).Trim(), entry, StringComparison.OrdinalIgnoreCase))
                    return line.Substring(line.IndexOf('=') + 1).Trim();
            }
            return null;
        }

        public string GetValue(string section, string entry, string defaultValue) => (string)GetValue(section, entry) ?? defaultValue;

        public bool GetValue(string section, string entry, bool defaultValue)
        {
            string value = (string)GetValue(section, entry);
            return value == null ? defaultValue : value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
        }
    }
}
