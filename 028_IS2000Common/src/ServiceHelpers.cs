/*
 * Reads a string value from the local machine registry.
 */
using System;
using System.ServiceProcess;
using Microsoft.Win32;

namespace IS2000Common
{
    public static class ServiceHelpers
    {
        private static readonly string BASE_REG_KEY = @"Software\JALBELIX Corporation\IS2000\";

        /// <summary>
        /// Looks under the base key plus location, and if that subkey is missing it falls back to a
        /// fixed OS subkey. Returns empty when neither the key nor the value exists; a non-string
        /// value makes the cast throw.
        /// </summary>
        public static string GetRegistryValue(string location, string key)
        {
            String returnValue = string.Empty;
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(BASE_REG_KEY + location + @"\", false);
            if (rk == null)
            {
                rk = Registry.LocalMachine.OpenSubKey(@"Software\JALBELIX Corporation\IS1001\OS\", true);
            }
            if (rk == null)
                return returnValue;
            var returnObj = rk.GetValue(key);

            if (returnObj != null)
                returnValue = (string) returnObj;

            return returnValue;
        }
        
    }
}
