using System;
using System.Collections.Generic;
using System.IO;

namespace Ini
{
    /// <summary>
    /// Keys of an INI file ("[section]" lines, then "key=value" lines). Section and key names are
    /// compared without case. A missing file, section or key reads as "".
    /// </summary>
    public class IniFile
    {
        public string path;

        public IniFile(string INIPath)
        {
            path = INIPath;
        }

        /// <summary>
        /// Sets the key, adding the section and the key where they are missing; every other line
        /// of the file stays as it was.
        /// </summary>
        public void IniWriteValue(string Section, string Key, string Value)
        {
            List<string> lines = File.Exists(path) ? new List<string>(File.ReadAllLines(path)) : new List<string>();
            int section = lines.FindIndex(l => IsSection(l, Section));
            if (section < 0)
            {
                lines.Add("[" + Section + "]");
                section = lines.Count - 1;
            }
            int end = lines.FindIndex(section + 1, l => IsSection(l, null));
            if (end < 0)
                end = lines.Count;
            int key = lines.FindIndex(section + 1, end - section - 1, l => IsKey(l, Key));
            if (key < 0)
                lines.Insert(end, Key + "=" + Value);
            else
                lines[key] = Key + "=" + Value;
            File.WriteAllLines(path, lines);
        }

        public string IniReadValue(string Section, string Key)
        {
            bool inSection = false;
            if (File.Exists(path))
            {
                foreach (string line in File.ReadAllLines(path))
                {
                    if (IsSection(line, null))
                        inSection = IsSection(line, Section);
                    else if (inSection && IsKey(line, Key))
                        return line.Substring(line.IndexOf('=') + 1).Trim();
                }
            }
            return "";
        }

        /// <summary>A "[name]" line; any section when name is null.</summary>
        private static bool IsSection(string line, string name)
        {
            line = line.Trim();
            return line.StartsWith("[") && line.EndsWith("]") &&
                (name == null || string.Equals(line.Substring(1, line.Length - 2).Trim(), name, StringComparison.OrdinalIgnoreCase));
        }

        private static bool IsKey(string line, string key)
        {
            int i = line.IndexOf('=');
            return i > 0 && string.Equals(line.Substring(0, i).Trim(), key, StringComparison.OrdinalIgnoreCase);
        }
    }
}
