/*
 * MatchesName throws ArgumentNullException for a null user or name. Otherwise it compares the name
 * to the user's Name, ignoring case under the invariant culture.
 */
using System;

namespace SecurityLib.UserModel
{
    public static class CUserManagerUtilities
    {
        public static bool MatchesName(this global::UserModel.CUserBase user, string name)
        {
            if (user == null)
                throw new ArgumentNullException("user");
            if (name == null)
                throw new ArgumentNullException("name");

            return string.Equals(name, user.Name, StringComparison.InvariantCultureIgnoreCase);
        }
    }
}
