/*
 * Reads and writes string values in an INI file through the Win32 profile-string functions. Calls
 * are serialized by a per-instance lock.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Reflection;

namespace SyteDex.Objects
{
    public class ISINIFile
    {
        public string path;

        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString")]
        private static extern long WritePrivateProfileString(string section,
        string key, string val,
        string filePath);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section,
                 string key, string def, StringBuilder retVal,
            int size, string filePath);

        /// <summary>
        /// The lock belongs to the instance, so two ISINIFile objects that point at the same file
        /// do not block each other.
        /// </summary>
        private object _iniLock = new object();

        public ISINIFile(string ININame)
        {
            var fullName = Assembly.GetExecutingAssembly().CodeBase;
            // The path is the executing assembly's location with ".dll" replaced by ".ini", so a
            // plugin at C:\Plugins\Plugin.dll uses C:\Plugins\Plugin.ini.
            path = new Uri(fullName).LocalPath.Replace(".dll", ".ini");
        }

        public void IniWriteValue(string Section, string Key, string Value)
        {
            lock (_iniLock)
            {
                WritePrivateProfileString(Section, Key, Value, this.path);
            }
        }

        public string IniReadValue(string Section, string Key)
        {
            StringBuilder temp = new StringBuilder(255);
            lock (_iniLock)
            {
                // Reads into a 255-character buffer with an empty default. A missing key or file
                // therefore returns an empty string, and a longer value comes back cut short.
                int i = GetPrivateProfileString(Section, Key, "", temp, 255, this.path);
            }
            return temp.ToString();
        }

    }
}
