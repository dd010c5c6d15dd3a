/*
 * Lists the children of a directory entry opened at a given path with the given credentials,
 * either with their string-valued properties flattened into one text line each, or as bare paths.
 * Both methods swallow errors and return whatever was collected before the failure.
 */
using System.Collections.Generic;
using System.DirectoryServices;
using System.Text;

namespace IS2000Common.Users
{
    public class ActiveDirectory
    {
        public string[] EnumerateObjects(string adPath, string username, string password)
        {
            List<string> returnVal = new List<string>();
            List<string> val = new List<string>();
            StringBuilder ret = new StringBuilder();
            try
            {
                DirectoryEntry myLdapConnection = new DirectoryEntry(adPath, username, password);
                foreach (DirectoryEntry entry in myLdapConnection.Children)
                {
                    // Each entry becomes "path|name = v1,v2|name2 = ...|"; values that are not
                    // strings are skipped, so a property holding only such values appears as "name
                    // = |".
                    ret.Append(entry.Path + "|");
                    foreach (string prop in entry.Properties.PropertyNames)
                    {
                        foreach (object prop2 in entry.Properties[prop])
                        {
                            if (prop2.GetType() == typeof(string))
                                val.Add(prop2.ToString());
                        }
                        ret.Append(prop + " = " + string.Join(",", val) + "|");
                        // val and ret are reused across iterations, so clearing them here keeps
                        // values from one property or entry out of the next.
                        val.Clear();
                    }
                    returnVal.Add(ret.ToString());
                    ret.Clear();
                }
            }
            catch
            {
            }
            return returnVal.ToArray();
        }

        public string[] PathOnly(string adPath, string username, string password)
        {
            List<string> returnVal = new List<string>();
            try
            {
                DirectoryEntry myLdapConnection = new DirectoryEntry(adPath, username, password);
                foreach (DirectoryEntry entry in myLdapConnection.Children)
                {
                    returnVal.Add(entry.Path);
                }
            }
            catch
            {
            }
            return returnVal.ToArray();
        }

    }
}
