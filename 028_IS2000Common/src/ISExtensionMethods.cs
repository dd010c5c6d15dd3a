/*
 * Adds TruncateToLength, which keeps at most targetLength leading characters and returns shorter
 * strings unchanged.
 */
using System;

namespace IS2000Common
{
    public static class ISExtensionMethods
    {
        public static string TruncateToLength(this string strToTruncate, Int32 targetLength)
        {
            if (strToTruncate.Length <= targetLength) return strToTruncate;

            return strToTruncate.Substring(0, targetLength);
        }
    }
}
