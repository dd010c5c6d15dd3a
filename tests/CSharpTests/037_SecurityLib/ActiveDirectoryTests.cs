// Active Directory jobs of 037_SecurityLib against the LDAP directory stand-in (stubs/ActiveDirectory/start.sh, slapd on
// 127.0.0.1:50371, stopped when the test process ends).
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using Seer.BaseLibCS;
using SecurityLib;
using SecurityLib.Server;
using UserModel;
using UserModel.Server;
using Xunit;

namespace CSharpTests.SecurityLib037
{
    /// <summary>
    /// All tests share the directory seeded once in the static constructor and the process-wide
    /// security and user managers.
    /// </summary>
    public class ActiveDirectoryTests : IClassFixture<SecurityLibFixture>
    {
        const string Base = "DC=is2000,DC=test";
        static readonly object s_lock = new object();
        static readonly CSecurityManager Sec;
        static readonly CUserManager Users;
        /// <summary>
        /// A random six-digit run number goes into every account name and SID, so the entries and
        /// users of one run do not collide with those of another.
        /// </summary>
        static readonly string Run = new Random().Next(100000, 999999).ToString();

        /// <summary>
        /// For example, run 123456 and rid 1200 give S-1-5-21-37-123456-1-1200. Groups are mapped
        /// and users are checked by these SIDs.
        /// </summary>
        static string Sid(int rid) { return "S-1-5-21-37-" + Run + "-1-" + rid; }

        static string Entry(string cls, string cn, string account, int rid, params string[] extra)
        {
            var sid = new SecurityIdentifier(Sid(rid));
            var bytes = new byte[sid.BinaryLength];
            sid.GetBinaryForm(bytes, 0);
            // The SID is written in binary form, base64-encoded after LDIF's double colon for
            // binary values. Each extra attribute gets its own line, and a blank line ends the
            // entry.
            return string.Format("dn: CN={0},{1}\nobjectClass: {2}\ncn: {0}\nsAMAccountName: {3}\nobjectSid:: {4}\ndistinguishedName: CN={0},{1}\n{5}\n",
                cn, Base, cls, account, Convert.ToBase64String(bytes), string.Join("", extra.Select(e => e + "\n")));
        }

        static ActiveDirectoryTests()
        {
            // Staff > Managers > alice (full name, description, primary group 513 that the directory lacks); bob in Staff.
            var ldif = Path.GetTempFileName();
            // The base entry comes first, ahead of the entries placed under it.
            File.WriteAllText(ldif, "dn: " + Base + "\nobjectClass: dcObject\nobjectClass: organization\ndc: is2000\no: is2000\n\n" +
                Entry("group", "Staff", "staff" + Run, 1200, "name: Staff") +
                Entry("group", "Managers", "managers" + Run, 1201, "name: Managers", "memberOf: CN=Staff," + Base) +
                Entry("user", "Alice", "alice" + Run, 1105, "name: Alice Smith", "description: night shift", "objectCategory: person",
                      "userPassword: alice-pw", "primaryGroupID: 513", "memberOf: CN=Managers," + Base) +
                Entry("user", "Bob", "bob" + Run, 1106, "name: Bob Jones", "objectCategory: person", "userPassword: bob-pw", "memberOf: CN=Staff," + Base));
            var script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/ActiveDirectory/start.sh");
            // The script gets the port, base, admin password, LDIF file and this process's id. The
            // constructor waits only for the script itself to return.
            var p = Process.Start(new ProcessStartInfo("bash", string.Join(" ", script, "50371", Base, "ad-037", ldif, Process.GetCurrentProcess().Id))
                { UseShellExecute = false });
            p.WaitForExit();
            DbUtils.SetSettingGlobal("Main", "UserModel", "Seer"); // a run that died in AD mode left it set
            // The path, bind user and password match the base and password handed to the script.
            DbUtils.SetSettingGlobal("ActiveDirectory", "Path", "LDAP://127.0.0.1:50371/" + Base);
            DbUtils.SetSettingGlobal("ActiveDirectory", "User", "cn=admin," + Base);
            DbUtils.SetSettingGlobal("ActiveDirectory", "Password", "ad-037");
            Sec = CSecurityManager.GetSecurityManager();
            Users = CUserManager.GetUserManager();
        }

        static void Login(string name, string password)
        {
            // The principal installed on the current thread carries the serialized token, and
            // later manager calls on this thread run under it.
            var token = Sec.Authenticate(new Credentials(name, password));
            Thread.CurrentPrincipal = new SeerPrincipal(new GenericIdentity(name), Sec.GetSerializedToken(token).GetPrincipalToken());
        }

        /// <summary>Seer groups mapped to the directory's Staff and Managers, then AD mode (its own background sync let finish).</summary>
        static void SwitchToAD(out CUserGroupBase staff, out CUserGroupBase managers)
        {
            Login(CSecurityManagerBase.SYSTEM_USERNAME, SecurityLibFixture.SystemPassword);
            // The groups are created under the root group and carry the SIDs of Staff (1200) and
            // Managers (1201). Directory members are placed into them by these SIDs.
            staff = Users.CreateGroup(Users.RootGroup);
            staff.ActiveDirectoryID = Sid(1200);
            managers = Users.CreateGroup(Users.RootGroup);
            managers.ActiveDirectoryID = Sid(1201);
            Users.SaveChanges(false);
            Sec.SetAuthenticationMode(TAuthenticationMode.AD);
            Thread.Sleep(3000);
        }

        /// <summary>Back to Seer mode, then waits until no background sync holds the run (Mono aborts a thread still syncing
        /// when the test domain unloads, and that abort kills the process).</summary>
        static void SwitchToSeer()
        {
            Sec.SetAuthenticationMode(TAuthenticationMode.Seer);
            // The loop stops after ten free checks in a row (about one second) or after 300 tries
            // (about 30 seconds).
            for (int quiet = 0, i = 0; quiet < 10 && i < 300; i++)
            {
                bool free;
                // Opening the named semaphore reports in free whether this call created it. Free
                // means nobody else holds it open, and disposing it at once gives it up again.
                using (new Semaphore(0, 1, "ValbenixADSync", out free)) { }
                // Any busy check sets the count back to zero.
                quiet = free ? quiet + 1 : 0;
                Thread.Sleep(100);
            }
        }

        [Fact]
        public void ADLoginCreatesTheUserFromTheDirectory()
        {
            // s_lock keeps the AD-mode tests from switching the authentication mode at the same
            // time.
            lock (s_lock)
            {
                CUserGroupBase staff, managers;
                SwitchToAD(out staff, out managers);
                try
                {
                    // A wrong password is refused and must not create the user.
                    Assert.Throws<UnauthorizedAccessException>(() => Sec.Authenticate(new Credentials("bob" + Run, Utils.EncodeString("wrong"))));
                    Assert.Null(Users.GetUser("bob" + Run));
                    // The first login with the encoded password creates bob with his directory SID
                    // and Staff membership.
                    Assert.NotEqual(Guid.Empty, Sec.Authenticate(new Credentials("bob" + Run, Utils.EncodeString("bob-pw"))));
                    var bob = Users.GetUser("bob" + Run);
                    Assert.Equal(Sid(1106), bob.ActiveDirectoryID);
                    Assert.True(Users.IsUserInGroup(bob, staff));
                    // The same password without encoding is refused.
                    Assert.Throws<UnauthorizedAccessException>(() => Sec.Authenticate(new Credentials("bob" + Run, "bob-pw")));
                }
                finally { SwitchToSeer(); }
            }
        }

        [Fact]
        public void SynchronizationCopiesTheDirectoryAndDeletesMissingUsers()
        {
            lock (s_lock)
            {
                Login(CSecurityManagerBase.SYSTEM_USERNAME, SecurityLibFixture.SystemPassword);
                // Alice and ghost are made as plain users before AD mode. The sync must attach
                // alice to her directory entry and drop ghost, who has none.
                var alice = Users.CreateUser(Users.RootGroup);
                alice.Name = "alice" + Run;
                var ghost = Users.CreateUser(Users.RootGroup);
                ghost.Name = "ghost" + Run;
                Users.SaveChanges(false);
                CUserGroupBase staff, managers;
                SwitchToAD(out staff, out managers);
                try
                {
                    Users.ForceActiveDirectorySynchronization(false);
                    alice = Users.GetUser("alice" + Run);
                    Assert.Equal(Sid(1105), alice.ActiveDirectoryID);
                    Assert.Equal("Alice Smith", alice.FullName);
                    Assert.Equal("night shift", alice.Description);
                    Assert.Null(Users.GetUser("ghost" + Run));
                    // Alice's memberOf Managers puts her in managers, and Managers' memberOf Staff
                    // makes staff a parent of managers.
                    Assert.True(Users.IsUserInGroup(alice, managers));
                    Assert.Contains(staff, managers.DirectParents);
                    // After Refresh the results must still hold.
                    Users.Refresh();
                    Assert.Equal(Sid(1105), Users.GetUser("alice" + Run).ActiveDirectoryID);
                    Assert.Null(Users.GetUser("ghost" + Run));
                }
                finally { SwitchToSeer(); }
            }
        }

        [Fact]
        public void SearchFindsUsersAndGroups()
        {
            // With these criteria the term "a" finds alice, managers and staff but not bob. The
            // names are sorted before comparing, so the returned order does not matter.
            var found = new ActiveDirectorySearcher().Search(new ActiveDirectorySearchCriteria("a", false, true, true, 10)).Entries;
            Assert.Equal(new[] { "alice" + Run, "managers" + Run, "staff" + Run }, found.Select(e => e.AccountName).OrderBy(n => n));
            Assert.Equal(Sid(1200), found.Single(e => e.AccountName == "staff" + Run).SID);
            // The full account name with these criteria must give exactly one entry.
            var exact = new ActiveDirectorySearcher().Search(new ActiveDirectorySearchCriteria("bob" + Run, true, true, false, 10)).Entries;
            Assert.Equal("Bob Jones", exact.Single().Name);
        }

        [Fact]
        public void AsyncSearchHandsTheResultsToTheCallback()
        {
            Seer.DirectoryServices.ActiveDirectory.Directory found = null;
            var done = new ManualResetEvent(false);
            // The callback sets found before signalling, so found is set once WaitOne returns
            // true.
            new ActiveDirectorySearcher().SearchAsync(new ActiveDirectorySearchCriteria("bob" + Run, true, true, false, 10), (c, d) => { found = d; done.Set(); });
            Assert.True(done.WaitOne(10000));
            Assert.Equal("Bob Jones", found.Entries.Single().Name);
        }
    }
}
