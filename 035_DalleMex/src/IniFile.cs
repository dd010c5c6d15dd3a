using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace DalleMex
{
    /// <summary>
    /// Driver INI file (Milestone, Axis, AssaDSR settings): Read(key, section) gives "" when the key
    /// or the file is missing; Write(key, value, section) adds or replaces the key, creating the file.
    /// </summary>
    internal class IniFile
    {
        public string Path { get; }

        public IniFile(string path)
        {
            Path = path;
        }

        public string Read(string key, string section)
        {
            lock (this)
            {
                List<string> lines = File.Exists(Path) ? File.ReadAllLines(Path).ToList() : new List<string>();
                int i = FindKey(lines, key, section, out _);
                return i < 0 ? string.Empty : lines[i].Substring(lines[i].IndexOf('=') + 1).Trim();
            }
        }

        public void Write(string key, string value, string section)
        {
            lock (this)
            {
                List<string> lines = File.Exists(Path) ? File.ReadAllLines(Path).ToList() : new List<string>();
                int i = FindKey(lines, key, section, out int end);
                if (i >= 0)
                    lines[i] = key + "=" + value;
                else if (end >= 0)
                    lines.Insert(end, key + "=" + value);
                else
                    lines.AddRange(new[] { "[" + section + "]", key + "=" + value });
                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Path));
                File.WriteAllLines(Path, lines);
            }
        }

        // Index of the key's line in the section, else -1; end is where the section's lines end (-1 without the section).
        private static int FindKey(List<string> lines, string key, string section, out int end)
        {
            end = -1;
            bool inSection = false;
            for (int i = 0; i < lines.Count; i++)
            {
                string line = lines[i].Trim();
                if (line.StartsWith("["))
                {
                    if (inSection) { end = i; return -1; }
                    inSection = string.Equals(line.Trim('[', ']'), section, System.StringComparison.OrdinalIgnoreCase);
                }
                else if (inSection && line.Contains("=") && string.Equals(line.Substring(0, line.IndexOf('=')).Trim(), key, System.StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            if (inSection) end = lines.Count;
            return -1;
        }
    }
}
