// Seer base library (the maker's own, in no registry): Active Directory access over LDAP (System.DirectoryServices).
// The LDAP server is named by the settings ActiveDirectory/Path (e.g. LDAP://127.0.0.1/DC=example,DC=com), User and Password.
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.Text.RegularExpressions;
using Seer.BaseLibCS;

namespace Seer.BaseLibCS
{
    public class CActiveDirectory : IDisposable
    {
        private readonly string m_path = ConfigUtils.GetSettingGlobal("ActiveDirectory", "Path", "LDAP://127.0.0.1");
        private DirectoryEntry m_root;

        public DirectoryEntry Root
        {
            get
            {
                return m_root = m_root ?? new DirectoryEntry(m_path, ConfigUtils.GetSettingGlobal("ActiveDirectory", "User", null),
                    ConfigUtils.GetSettingGlobal("ActiveDirectory", "Password", null));
            }
        }

        /// <summary>Finds the account's entry (as the service user), then binds with its distinguished name and the password;
        /// returns the account name (without a domain part) or throws. An empty password would be an anonymous bind: refused.</summary>
        public string Authenticate(string userName, string password)
        {
            var account = userName.Contains("\\") ? userName.Substring(userName.IndexOf('\\') + 1) : userName;
            if (string.IsNullOrEmpty(password)) throw new UnauthorizedAccessException("No password for " + account);
            SearchResult found;
            var searcher = new DirectorySearcher(Root, "(sAMAccountName=" + Seer.DirectoryServices.ActiveDirectory.Directory.Escape(account) + ")");
            try { found = searcher.FindOne(); }
            finally { Seer.DirectoryServices.ActiveDirectory.Directory.Close(searcher); }
            var dn = found == null ? null : Seer.DirectoryServices.ActiveDirectory.Directory.Values(found, "distinguishedName").FirstOrDefault();
            if (dn == null) throw new UnauthorizedAccessException("No directory account " + account);
            var entry = new DirectoryEntry(m_path, dn.ToString(), password);
            try { entry.RefreshCache(); }
            finally { Seer.DirectoryServices.ActiveDirectory.Directory.Close(entry); }
            return account;
        }

        public void Dispose()
        {
            if (m_root != null) m_root.Dispose();
            m_root = null;
        }
    }
}

namespace Seer.DirectoryServices.ActiveDirectory
{
    [Serializable]
    public class DirectoryEntryInfo
    {
        public string SID { get; set; }
        public string DistinguishedName { get; set; }
        public string Name { get; set; }
        public string AccountName { get; set; }
        public string Description { get; set; }
        public string CommonName { get; set; }
        public string[] Parents { get; set; }
        public int PrimaryGroupId { get; set; }
        public bool IsGroup { get; set; }

        public string ToString(bool detailed)
        {
            return detailed ? string.Format("{0} ({1}, {2})", Name, AccountName, DistinguishedName) : Name;
        }

        public override string ToString() { return ToString(false); }
    }

    /// <summary>Entries read from the directory, found by distinguished name, SID or account name.</summary>
    public class Directory
    {
        private readonly List<DirectoryEntryInfo> m_entries = new List<DirectoryEntryInfo>();

        public Directory() { MaxSize = 1000; }
        public Directory(DirectoryEntryInfo[] entries) : this() { m_entries.AddRange(entries); }

        public int MaxSize { get; set; }
        public DirectoryEntryInfo[] Entries { get { return m_entries.ToArray(); } }

        internal static string Escape(string s)
        {
            return (s ?? string.Empty).Replace("\\", "\\5c").Replace("*", "\\2a").Replace("(", "\\28").Replace(")", "\\29");
        }

        private static string Term(string search, bool exact)
        {
            return exact ? Escape(search) : "*" + Escape(search) + "*";
        }

        public int PopulateUsers(DirectoryEntry root, string search, bool exact)
        {
            return Populate(root, string.Format("(&(objectCategory=person)(objectClass=user)(|(sAMAccountName={0})(name={0})))", Term(search, exact)));
        }

        public int PopulateGroups(DirectoryEntry root, string search, bool exact)
        {
            return Populate(root, string.Format("(&(objectClass=group)(|(sAMAccountName={0})(name={0})))", Term(search, exact)));
        }

        /// <summary>Adds the entries that the LDAP filter finds; returns how many were added.</summary>
        public int Populate(DirectoryEntry root, string filter)
        {
            // A SID given in its text form (S-1-5-...) is matched by its binary value, which every LDAP server compares.
            filter = Regex.Replace(filter, @"\(objectSid=(S-[0-9-]+)\)", m =>
            {
                var sid = new SecurityIdentifier(m.Groups[1].Value);
                var bytes = new byte[sid.BinaryLength];
                sid.GetBinaryForm(bytes, 0);
                return "(objectSid=" + string.Concat(bytes.Select(b => "\\" + b.ToString("x2"))) + ")";
            });
            int added = 0;
            var searcher = new DirectorySearcher(root, filter) { SizeLimit = MaxSize };
            try
            {
                foreach (SearchResult r in searcher.FindAll())
                {
                    var info = new DirectoryEntryInfo
                    {
                        DistinguishedName = First(r, "distinguishedName"),
                        Name = First(r, "name"),
                        CommonName = First(r, "cn"),
                        AccountName = First(r, "sAMAccountName"),
                        Description = First(r, "description"),
                        Parents = Values(r, "memberOf").Select(o => o.ToString()).ToArray(),
                        IsGroup = Values(r, "objectClass").Any(o => o.ToString() == "group"),
                    };
                    int pg;
                    if (int.TryParse(First(r, "primaryGroupID"), out pg)) info.PrimaryGroupId = pg;
                    var raw = Values(r, "objectSid").FirstOrDefault();
                    var sid = raw is string ? ReadBinary(root, info.DistinguishedName, "objectSid") : raw as byte[];
                    if (sid != null) info.SID = new SecurityIdentifier(sid, 0).Value;
                    if (GetEntry(info.DistinguishedName) == null) { m_entries.Add(info); added++; }
                }
            }
            finally { Close(searcher); }
            return added;
        }

        /// <summary>Mono's DirectorySearcher hands binary values back as UTF-8 text, which loses bytes: read the value again
        /// through the LDAP library beneath it, as the service user of the settings ActiveDirectory/User and Password.</summary>
        private static byte[] ReadBinary(DirectoryEntry root, string distinguishedName, string attribute)
        {
            var uri = new Uri(root.Path);
            var cn = new Novell.Directory.Ldap.LdapConnection();
            try
            {
                cn.Connect(uri.Host, uri.Port > 0 ? uri.Port : 389);
                cn.Bind(root.Username, ConfigUtils.GetSettingGlobal("ActiveDirectory", "Password", null));
                var value = cn.Read(distinguishedName, new[] { attribute }).getAttribute(attribute);
                return value == null ? null : (byte[])(Array)value.ByteValue;
            }
            finally { Close(cn); }
        }

        /// <summary>Closes an LDAP connection (an LdapConnection, or the one that Mono's DirectoryEntry and DirectorySearcher hold in
        /// _conn) once its reader thread has ended by itself: the connection is unbound, the server closes it, and the thread
        /// ends. Mono's LDAP library would close it by aborting that thread, and an abort that meets the socket's close ends the
        /// process, with or without a wait before it.</summary>
        internal static void Close(object holder)
        {
            var field = holder.GetType().GetField("_conn", BindingFlags.NonPublic | BindingFlags.Instance);
            var cn = holder as Novell.Directory.Ldap.LdapConnection ??
                (field == null ? null : field.GetValue(holder) as Novell.Directory.Ldap.LdapConnection);
            try
            {
                if (cn != null && cn.Connected) cn.SendRequest(new Novell.Directory.Ldap.LdapUnbindRequest(null), null);
                for (int i = 0; cn != null && cn.Connected && i < 200; i++) System.Threading.Thread.Sleep(10);
                if (holder is IDisposable) ((IDisposable)holder).Dispose(); // closes the connection only where it is still open
                else if (cn.Connected) cn.Disconnect();
            }
            catch (NullReferenceException) { } // Mono's LDAP library may fail while closing a connection that is already done with
        }

        /// <summary>The values of an attribute; none where the entry lacks it (Mono then gives no collection at all).</summary>
        internal static object[] Values(SearchResult r, string name)
        {
            var values = r.Properties.Contains(name) ? r.Properties[name] : null;
            return values == null ? new object[0] : values.Cast<object>().ToArray();
        }

        private static string First(SearchResult r, string name)
        {
            var value = Values(r, name).FirstOrDefault();
            return value == null ? null : value.ToString();
        }

        public DirectoryEntryInfo GetEntry(string distinguishedName)
        {
            return m_entries.FirstOrDefault(e => string.Equals(e.DistinguishedName, distinguishedName, StringComparison.OrdinalIgnoreCase));
        }

        public DirectoryEntryInfo GetEntryBySID(string sid)
        {
            return m_entries.FirstOrDefault(e => e.SID == sid);
        }

        public DirectoryEntryInfo GetEntryByAccountName(string accountName)
        {
            return m_entries.FirstOrDefault(e => string.Equals(e.AccountName, accountName, StringComparison.OrdinalIgnoreCase));
        }
    }
}
