using System;
using System.IO;

namespace BadgePreview
{
    /// <summary>
    /// Reads values from a settings file of [Section] headers and key=value lines, as BadgeMaker asks for them.
    /// Names match without regard to case; a missing key gives an empty string, a missing file throws.
    /// </summary>
    class INIFile
    {
        private readonly string[] lines;

        public INIFile(string path)
        {
            lines = File.ReadAllLines(path);
        }

        public string Read(string key, string section)
        {
            string current = null;
            foreach (var raw in lines)
            {
                var line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    current = line.Substring(1, line.Length - 2).Trim();
                }
                else if (string.Equals(current, section, StringComparison.OrdinalIgnoreCase) && line.Contains("=")
                    && string.Equals(line.Substring(0, line.IndexOf('=')).Trim(), key, StringComparison.OrdinalIgnoreCase))
                {
                    return line.Substring(line.IndexOf('=') + 1).Trim();
                }
            }
            return string.Empty;
        }
    }
}
