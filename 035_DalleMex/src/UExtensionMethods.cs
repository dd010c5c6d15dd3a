using System;
using System.Collections.Generic;
using System.Linq;
using UCommon.AccessControl;

namespace DalleMex
{
    public static class UExtensionMethods
    {
        /// <summary>
        /// Returns the first targetLength characters, or the string as is when it is no longer than
        /// that; a null string throws.
        /// </summary>
        public static string TruncateToLength(this string strToTruncate, int targetLength)
        {            
            if (strToTruncate.Length <= targetLength)
            {
                return strToTruncate;
            }

            return strToTruncate.Substring(0, targetLength);
        }

        /// <summary>
        /// 116 lines name doors by their index on the controller (a number); each such door of the levels becomes the
        /// reader address that the driver's controller reads. Other door values stay as they are.
        /// </summary>
        public static void AddressDoorsByIndex(this List<AccessLevel> acls, Func<int, string> readerAddress)
        {
            foreach (var acl in acls)
            {
                var doors = acl.TimeAndDoors.Select(z => new KeyValuePair<ushort, string>(z.Key, int.TryParse(z.Value, out int door) ? readerAddress(door) : z.Value)).ToList();
                acl.TimeAndDoors.Clear();
                acl.TimeAndDoors.AddRange(doors);
            }
        }
    }
}
