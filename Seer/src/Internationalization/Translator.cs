// Seer base library (the maker's own, in no registry): text ids and the translator, on an English string table (Strings.txt).
using System;
using System.Collections.Generic;
using System.IO;

namespace Seer.Internationalization
{
    /// <summary>
    /// Wraps one key of the string table. GetString looks the text up by ID, and ToString gives the
    /// key itself, not the translated text, so printing an item shows the key.
    /// </summary>
    public class ResourceIDItem
    {
        public ResourceIDItem(string id) { ID = id; }
        public string ID { get; private set; }
        public override string ToString() { return ID; }
    }

    /// <summary>
    /// Each field wraps a key that GetString looks up in the string file. A key that the file lacks
    /// only fails when GetString is called for it, not when this class loads.
    /// </summary>
    public static class ResourceID
    {
        public static readonly ResourceIDItem T_UserRightGroupConfiguration = new ResourceIDItem("UserRightGroupConfiguration");
        public static readonly ResourceIDItem T_UserRightGroupMisc = new ResourceIDItem("UserRightGroupMisc");
        public static readonly ResourceIDItem T_UserGroupRightGroupConfiguration = new ResourceIDItem("UserGroupRightGroupConfiguration");
        public static readonly ResourceIDItem T_UserGroupRightGroupMisc = new ResourceIDItem("UserGroupRightGroupMisc");
        public static readonly ResourceIDItem T_6_3233_4000_1 = new ResourceIDItem("6.3233.4000.1");
        public static readonly ResourceIDItem T_6_3233_4000_2 = new ResourceIDItem("6.3233.4000.2");
        public static readonly ResourceIDItem T_6_3233_4001_1 = new ResourceIDItem("6.3233.4001.1");
        public static readonly ResourceIDItem T_6_3233_4001_2 = new ResourceIDItem("6.3233.4001.2");
        public static readonly ResourceIDItem T_6_3233_4002_1 = new ResourceIDItem("6.3233.4002.1");
        public static readonly ResourceIDItem T_6_3233_4002_2 = new ResourceIDItem("6.3233.4002.2");
        public static readonly ResourceIDItem T_6_3233_4003_1 = new ResourceIDItem("6.3233.4003.1");
        public static readonly ResourceIDItem T_6_3233_4003_2 = new ResourceIDItem("6.3233.4003.2");
        public static readonly ResourceIDItem T_6_3233_4004_1 = new ResourceIDItem("6.3233.4004.1");
        public static readonly ResourceIDItem T_6_3233_4004_2 = new ResourceIDItem("6.3233.4004.2");
        public static readonly ResourceIDItem T_6_3233_4005_1 = new ResourceIDItem("6.3233.4005.1");
        public static readonly ResourceIDItem T_6_3233_4005_2 = new ResourceIDItem("6.3233.4005.2");
        public static readonly ResourceIDItem T_6_3233_4100_1 = new ResourceIDItem("6.3233.4100.1");
        public static readonly ResourceIDItem T_6_3233_4100_2 = new ResourceIDItem("6.3233.4100.2");
        public static readonly ResourceIDItem T_6_3233_4101_1 = new ResourceIDItem("6.3233.4101.1");
        public static readonly ResourceIDItem T_6_3233_4101_2 = new ResourceIDItem("6.3233.4101.2");
        public static readonly ResourceIDItem T_6_3233_4102_1 = new ResourceIDItem("6.3233.4102.1");
        public static readonly ResourceIDItem T_6_3233_4102_2 = new ResourceIDItem("6.3233.4102.2");
        public static readonly ResourceIDItem T_6_3233_4103_1 = new ResourceIDItem("6.3233.4103.1");
        public static readonly ResourceIDItem T_6_3233_4103_2 = new ResourceIDItem("6.3233.4103.2");
        public static readonly ResourceIDItem T_6_3233_4104_1 = new ResourceIDItem("6.3233.4104.1");
        public static readonly ResourceIDItem T_6_3233_4104_2 = new ResourceIDItem("6.3233.4104.2");
        public static readonly ResourceIDItem T_6_3233_4105_1 = new ResourceIDItem("6.3233.4105.1");
        public static readonly ResourceIDItem T_6_3233_4105_2 = new ResourceIDItem("6.3233.4105.2");
        public static readonly ResourceIDItem T_6_3233_4106_1 = new ResourceIDItem("6.3233.4106.1");
        public static readonly ResourceIDItem T_6_3233_4106_2 = new ResourceIDItem("6.3233.4106.2");
        public static readonly ResourceIDItem T_6_25289_4631 = new ResourceIDItem("6.25289.4631");
        public static readonly ResourceIDItem T_6_25289_4632 = new ResourceIDItem("6.25289.4632");
        public static readonly ResourceIDItem T_2941 = new ResourceIDItem("2941");
        public static readonly ResourceIDItem T_AE_NEVER_LOGIN = new ResourceIDItem("AE_NEVER_LOGIN");
        public static readonly ResourceIDItem T_SSO_ADD_GROUP_FAILED = new ResourceIDItem("SSO_ADD_GROUP_FAILED");
        public static readonly ResourceIDItem T_Reassigned_Reports_When_User_Deleted = new ResourceIDItem("Reassigned_Reports_When_User_Deleted");
        public static readonly ResourceIDItem T_Global_AccessExceptionAuthModeUnspecified = new ResourceIDItem("Global_AccessExceptionAuthModeUnspecified");
        public static readonly ResourceIDItem T_Global_AccessExceptionCannotPerform = new ResourceIDItem("Global_AccessExceptionCannotPerform");
        public static readonly ResourceIDItem T_Global_AccessExceptionIncorrectPassword = new ResourceIDItem("Global_AccessExceptionIncorrectPassword");
        public static readonly ResourceIDItem T_Global_AccessExceptionNotAuthAD = new ResourceIDItem("Global_AccessExceptionNotAuthAD");
        public static readonly ResourceIDItem T_Global_AccessExceptionUnableToAuth = new ResourceIDItem("Global_AccessExceptionUnableToAuth");
        public static readonly ResourceIDItem T_Global_AccessExceptionUnautheticatedCannotPerform = new ResourceIDItem("Global_AccessExceptionUnautheticatedCannotPerform");
        public static readonly ResourceIDItem T_Global_AccessExceptionUserDisabled = new ResourceIDItem("Global_AccessExceptionUserDisabled");
        public static readonly ResourceIDItem T_Global_AccessExceptionUserNotExist = new ResourceIDItem("Global_AccessExceptionUserNotExist");
        public static readonly ResourceIDItem T_Global_AccessExceptionUserTwoManRule = new ResourceIDItem("Global_AccessExceptionUserTwoManRule");
        public static readonly ResourceIDItem T_Global_AccessExceptionUsersAreTheSame = new ResourceIDItem("Global_AccessExceptionUsersAreTheSame");
        public static readonly ResourceIDItem T_Global_AccessExceptionUsersCantBeAddedToAdminGroup = new ResourceIDItem("Global_AccessExceptionUsersCantBeAddedToAdminGroup");
        public static readonly ResourceIDItem T_Global_AccessExceptionUsersNotInPool = new ResourceIDItem("Global_AccessExceptionUsersNotInPool");
        public static readonly ResourceIDItem T_Global_OperationExceptionRootGroup = new ResourceIDItem("Global_OperationExceptionRootGroup");
    }

    public class InternationalizationResourceNotInitializedException : Exception { }

    public class ResourceStringUnavailableException : Exception
    {
        /// <summary>
        /// The message names the key asked for, e.g. "No text for 2941" when no line of the file
        /// begins with "2941=".
        /// </summary>
        public ResourceStringUnavailableException(string id) : base("No text for " + id) { }
    }

    public static class Translator
    {
        /// <summary>
        /// Filled once by Load when Translator is first used. If the resource is missing,
        /// GetManifestResourceStream gives null and the StreamReader throws, so the type
        /// initializer fails and every later use of Translator throws TypeInitializationException,
        /// because a failed static initializer is not run again.
        /// </summary>
        private static readonly Dictionary<string, string> s_strings = Load();

        /// <summary>
        /// Builds the lookup table from the embedded string file, one key=value pair per line, with
        /// no trimming and no escapes: the text is exactly what follows the first '='.
        /// </summary>
        private static Dictionary<string, string> Load()
        {
            var d = new Dictionary<string, string>();
            using (var s = typeof(Translator).Assembly.GetManifestResourceStream("Seer.Internationalization.Strings.txt"))
            using (var r = new StreamReader(s))
            {
                string line;
                while ((line = r.ReadLine()) != null)
                {
                    // Splits at the first '=', so the text may itself hold '=': "a=b=c" gives key
                    // "a" and text "b=c". i is -1 for a line with no '=' and 0 for one starting
                    // with '=', and both are skipped, as are blank lines.
                    int i = line.IndexOf('=');
                    // A line is a comment only when '#' is its very first character, so " #x=y" is
                    // read as key " #x". Keys keep their spaces: "a = b" stores key "a " with text
                    // " b", which GetString for "a" will not find. A later line with the same key
                    // replaces an earlier one.
                    if (i > 0 && !line.StartsWith("#")) d[line.Substring(0, i)] = line.Substring(i + 1);
                }
            }
            return d;
        }

        /// <summary>
        /// Looks the item's ID up with the dictionary's default ordinal, case-sensitive comparison
        /// and returns the text as stored, with no fallback to the key or to another table. A null
        /// item throws NullReferenceException at id.ID.
        /// </summary>
        public static string GetString(ResourceIDItem id)
        {
            string text;
            // E.g. ResourceID.T_2941 gives the text after "2941=" in the file, or throws
            // ResourceStringUnavailableException for "2941" if no such line was read.
            if (!s_strings.TryGetValue(id.ID, out text)) throw new ResourceStringUnavailableException(id.ID);
            return text;
        }
    }
}
