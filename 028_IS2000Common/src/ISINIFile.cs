/*
 * Reads and writes keys in an INI file through the Windows kernel32 profile-string functions. The
 * constructor places the file in a Drivers folder under a local path read through ReadSys1. When
 * that lookup returns null, it uses the given path as is. A per-instance lock serializes the reads
 * and writes made through the same object.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace IS2000Common
{
    public class ISINIFile
    {
        public string path;
        public string DirectoryPath { get; private set; }

        private object _iniLock = new object();

        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);

        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string def, System.Text.StringBuilder retVal, int size, string filePath);

        /// <summary>
        /// Static, so one instance is shared by every ISINIFile.
        /// </summary>
        private static IS2000_Library.LibFunctions _regFunctions = new IS2000_Library.LibFunctions();

        public ISINIFile(string INIPath)
        {
            string _localPath = _regFunctions.ReadSys1("OS", "LocalPath");
            // DirectoryPath is empty when no local path is found.
            this.DirectoryPath = _localPath != null ? _localPath + "\\Drivers\\" : string.Empty;
            path = _localPath != null ? _localPath + "\\Drivers\\" + INIPath : INIPath;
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
            System.Text.StringBuilder _temp = new System.Text.StringBuilder(255);

            lock (_iniLock)
            {
                // The 255-character buffer includes the terminator, so longer values come back cut
                // to 254 characters; a missing key yields the empty default.
                int i = GetPrivateProfileString(Section, Key, "", _temp, 255, this.path);
            }

            return _temp.ToString();
        }

    }
}
