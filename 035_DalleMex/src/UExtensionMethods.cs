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
    }
}
