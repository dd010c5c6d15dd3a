// Jobs of 037_SecurityLib on MariaDB (db/037_securitylib.sql loaded): users and groups, login, tokens, rights, claims, profiles;
// the client's through the SeerWS stand-in (stubs/SeerWS).
using System;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.Threading;
using System.Text;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;
using MySqlConnector;
using Seer.BaseLibCS;
using SecurityLib;
using SecurityLib.Server;
using UserModel;
using UserModel.Server;
using Xunit;

namespace CSharpTests.SecurityLib037
{
    /// <summary>
    /// Each test runs on a fresh instance, as xUnit creates one per test, and the constructor
    /// reassigns the shared static managers every time. The tests that create users, groups or
    /// claims, or that start the host, wrap their bodies in s_lock.
    /// </summary>
    public class SecurityLibTests : IClassFixture<SecurityLibFixture>
    {
        /// <summary>
        /// Holding this lock keeps tests that log in and write to the model from interleaving. They
        /// share the static managers and the thread principal that Login installs. The XML round
        /// trip, the transaction test and the system-password test run without it.
        /// </summary>
        static readonly object s_lock = new object();
        /// <summary>
        /// These are static so the static helpers Login and NewUserInGroup can reach them without
        /// an instance.
        /// </summary>
        static CSecurityManager Sec;
        static CUserManager Users;
        readonly SecurityLibFixture m_fixture;

        /// <summary>
        /// Authenticate returns a token Guid, or throws UnauthorizedAccessException for a bad
        /// password. The token's principal token then becomes the thread's principal, so later
        /// DemandRight and DeleteUser calls check rights for this user.
        /// </summary>
        static void Login(string name, string password)
        {
            var token = Sec.Authenticate(new Credentials(name, password));
            Thread.CurrentPrincipal = new SeerPrincipal(new GenericIdentity(name), Sec.GetSerializedToken(token).GetPrincipalToken());
        }

        public SecurityLibTests(SecurityLibFixture fixture)
        {
            m_fixture = fixture;
            Sec = CSecurityManager.GetSecurityManager();
            Users = CUserManager.GetUserManager();
        }

        /// <summary>Makes a group under the root holding a new user; the group is allowed ViewUser and denied DeleteUser on the root.</summary>
        static CUserBase NewUserInGroup(string password, out CUserGroupBase group)
        {
            // Logs in as the system user so that the creates, SaveChanges and claim save below do
            // not run as whatever user the previous test left on the thread.
            Login(CSecurityManagerBase.SYSTEM_USERNAME, SecurityLibFixture.SystemPassword);
            group = Users.CreateGroup(Users.RootGroup);
            var user = Users.CreateUser(group);
            // The name is "u" plus the first 8 hex digits of a new GUID, for example "u3f9a0c1d".
            // This keeps names from colliding with users left in the database by earlier runs.
            user.Name = "u" + Guid.NewGuid().ToString("N").Substring(0, 8);
            user.Password = password;
            // The group and user are written here, before the claims below refer to their
            // SecurityIds.
            Users.SaveChanges(false);
            var maker = new ClaimMaker();
            // The group is the principal and the root group the resource, under the profile active
            // at this moment; later tests depend on which profile that was.
            maker.MakeClaim(group.SecurityId, Users.RootGroup.SecurityId, Sec.ActiveSecurityProfile.ID, UserRight.ViewUser.ID, Permission.Allow);
            maker.MakeClaim(group.SecurityId, Users.RootGroup.SecurityId, Sec.ActiveSecurityProfile.ID, UserRight.DeleteUser.ID, Permission.Deny);
            maker.Save();
            // Pauses so that the rights checks that follow run after the saved claims have been
            // picked up; nothing else here waits for them.
            Thread.Sleep(500);
            return user;
        }

        [Fact]
        public void CreateUserLoginAndCheckRights()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-1", out group);
                Assert.True(Users.IsUserInGroup(user, group));
                Assert.NotEqual(Guid.Empty, Sec.Authenticate(new Credentials(user.Name, "pw-1")));
                Assert.Throws<UnauthorizedAccessException>(() => Sec.Authenticate(new Credentials(user.Name, "wrong")));
                // The user sits in the group under the root, so the ViewUser allow on the root
                // reaches this user through that membership.
                Assert.True(Sec.HasRight(user.Name, user, UserRight.ViewUser));
                Assert.False(Sec.HasRight(user.Name, user, UserRight.DeleteUser));

                // From here on, the caller is this user, so DemandRight and DeleteUser check this
                // user's own rights, and the DeleteUser deny on the root makes both throw.
                Login(user.Name, "pw-1");
                Sec.DemandRight(user, UserRight.ViewUser);
                Assert.Throws<UnauthorizedAccessException>(() => Sec.DemandRight(user, UserRight.DeleteUser));
                Assert.Throws<UnauthorizedAccessException>(() => Users.DeleteUser(user));
            }
        }

        [Fact]
        public void DenyOnParentGroupWinsOverAllowOnResource()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-2", out group);
                var maker = new ClaimMaker();
                // An allow on the user itself is added, alongside the deny on the root from
                // NewUserInGroup; the check below expects the result to stay false.
                maker.MakeClaim(group.SecurityId, user.SecurityId, Sec.ActiveSecurityProfile.ID, UserRight.DeleteUser.ID, Permission.Allow);
                maker.Save();
                Thread.Sleep(500);
                Assert.False(Sec.HasRight(user.Name, user, UserRight.DeleteUser));
            }
        }

        [Fact]
        public void LocalCopyLoadsInsideTheCallersTransaction()
        {
            // The transaction is never committed, so disposing it rolls back the inserted row and
            // leaves the table as it was.
            var name = "tx" + Guid.NewGuid().ToString("N").Substring(0, 8);
            using (var cn = DbUtils.Open())
            using (var tx = cn.BeginTransaction())
            {
                var insert = new MySqlCommand("INSERT INTO users (SecurityId, LoginId, nm) VALUES (@id, @name, @name)", cn, tx);
                insert.Parameters.AddWithValue("@id", Guid.NewGuid().ToString());
                insert.Parameters.AddWithValue("@name", name);
                insert.ExecuteNonQuery();
                // The non-public constructor takes a DbTransaction, so the copy reads through the
                // same transaction and can see the row. That row is still uncommitted and would
                // not be visible from another connection.
                var copy = (CUserManager)typeof(CUserManager).GetConstructor(BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(DbTransaction) }, null).Invoke(new object[] { tx });
                Assert.NotNull(copy.GetUser(name));
            }
        }

        [Fact]
        public void WrongSystemPasswordIsRefused()
        {
            // Here the system password is passed through Utils.EncodeString, unlike the raw form
            // that NewUserInGroup uses to log in.
            Assert.NotEqual(Guid.Empty, Sec.Authenticate(new Credentials(CSecurityManagerBase.SYSTEM_USERNAME, Utils.EncodeString(SecurityLibFixture.SystemPassword))));
            Assert.Throws<UnauthorizedAccessException>(() => Sec.Authenticate(new Credentials(CSecurityManagerBase.SYSTEM_USERNAME, "wrong")));
        }

        [Fact]
        public void ClaimSavedThroughTheHostChangesTheRightsOfTheNextLogin()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-3", out group);
                m_fixture.StartHost();
                var ws = new SeerWSClient(user.Name, "pw-3");
                var client = ws.Login();
                // The group has no claim for EditGroupProperties yet, so the first login lacks it.
                Assert.False(client.HasRight(Users.RootGroup, UserGroupRight.EditGroupProperties));

                // The client ClaimMaker fixes the profile and the principal once; each MakeClaim
                // then names only the resource, right and permission.
                var maker = new SecurityLib.Client.ClaimMaker(client, client.ActiveSecurityProfile.ID, group.SecurityId);
                maker.MakeClaim(Users.RootGroup.SecurityId, UserGroupRight.EditGroupProperties.ID, Permission.Allow);
                maker.Save();
                // Polls up to 50 times at 100 ms, about 5 seconds, and logs in afresh each time,
                // since a client's rights are read at login. The assert after the loop catches a
                // timeout.
                for (int i = 0; i < 50 && !client.HasRight(Users.RootGroup, UserGroupRight.EditGroupProperties); i++)
                {
                    Thread.Sleep(100);
                    client = ws.Login();
                }
                Assert.True(client.HasRight(Users.RootGroup, UserGroupRight.EditGroupProperties));
            }
        }

        [Fact]
        public void ProfileSwitchThroughTheHostChangesTheRightsOfTheNextLogin()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-4", out group);
                m_fixture.StartHost();
                var ws = new SeerWSClient(user.Name, "pw-4");
                var client = ws.Login();
                Assert.True(client.HasRight(user, UserRight.ViewUser));
                // Profile 2 is added only when absent, since the database keeps it across runs;
                // Initialize reloads so that GetProfile(2) finds the new row.
                if (client.GetProfile(2) == null)
                {
                    var session = client.CreateProfileSession();
                    session.ProfileTable.Rows.Add(2, "Night");
                    session.Save();
                    client.Initialize();
                }
                // Switching profiles is global: it is stored in the Security/SecurityProfile
                // setting checked below. The finally block switches back to profile 1 so later
                // tests do not run under profile 2.
                client.SetActiveProfile(client.GetProfile(2));
                try
                {
                    Assert.Equal("2", ConfigUtils.GetSettingGlobal("Security", "SecurityProfile", ""));
                    client = ws.Login();
                    Assert.Equal(2, client.ActiveSecurityProfile.ID);
                    // The ViewUser claim belongs to the profile active when NewUserInGroup ran, so
                    // under profile 2 the user has no such right.
                    Assert.False(client.HasRight(user, UserRight.ViewUser));
                }
                finally { client.SetActiveProfile(client.GetProfile(1)); }
            }
        }

        [Fact]
        public void TwoManRuleLoginNeedsOneUserOfEachPool()
        {
            lock (s_lock)
            {
                CUserGroupBase pool1, pool2;
                var a = NewUserInGroup("pw-a", out pool1);
                var b = NewUserInGroup("pw-b", out pool2);
                // User c sits in pool1 next to a; it is saved by the SaveChanges call below
                // together with the guarded user.
                var c = Users.CreateUser(pool1);
                c.Name = a.Name + "c";
                c.Password = "pw-c";
                var guarded = Users.CreateUser(Users.RootGroup);
                guarded.Name = a.Name + "t";
                guarded.TwoManRuleUserGroupPool1ID = pool1.SecurityId;
                guarded.TwoManRuleUserGroupPool2ID = pool2.SecurityId;
                Users.SaveChanges(false);

                // The guarded user gives an empty password, and the login succeeds with one member
                // of each pool, here given in the order pool2 then pool1. The following asserts
                // fail the login when alone, with two members of pool1, and with a wrong pool2
                // password.
                Assert.NotEqual(Guid.Empty, Sec.Authenticate(new Credentials(guarded.Name, ""), new Credentials(b.Name, "pw-b"), new Credentials(a.Name, "pw-a")));
                Assert.Throws<UnauthorizedAccessException>(() => Sec.Authenticate(new Credentials(guarded.Name, "")));
                Assert.Throws<UnauthorizedAccessException>(() => Sec.Authenticate(new Credentials(guarded.Name, ""), new Credentials(a.Name, "pw-a"), new Credentials(c.Name, "pw-c")));
                Assert.Throws<UnauthorizedAccessException>(() => Sec.Authenticate(new Credentials(guarded.Name, ""), new Credentials(a.Name, "pw-a"), new Credentials(b.Name, "wrong")));
            }
        }

        [Fact]
        public void ClientLogsInAndChecksRightsThroughTheWebService()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-5", out group);
                m_fixture.StartHost();
                var client = new SeerWSClient(user.Name, "pw-5").Login();
                Assert.Equal(user.Name, client.GetCurrentPrincipal().Identity.Name);
                Assert.Equal(Sec.ActiveSecurityProfile.ID, client.ActiveSecurityProfile.ID);
                Assert.True(client.HasRight(user, UserRight.ViewUser));
                Assert.Throws<UnauthorizedAccessException>(() => client.DemandRight(user, UserRight.DeleteUser));
                // Through the web service, a wrong password surfaces as a SoapException at
                // Initialize rather than as UnauthorizedAccessException.
                Assert.Throws<SoapException>(() => new SeerWSClient(user.Name, "wrong").CreateSecurityManager().Initialize());
            }
        }

        [Fact]
        public void ListingTheUsersLeavesThemUnchanged()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                // The user is looked up again by name, so the modified flag is read from what the
                // manager returns.
                var user = Users.GetUser(NewUserInGroup("pw-6", out group).Name);
                Users.GetUserList();
                // Listing all users must not leave a loaded user marked as modified.
                Assert.False(user.IsModified);
            }
        }

        [Fact]
        public void DeletedGroupReportsItsDeletion()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                NewUserInGroup("pw-7", out group);
                group = Users.GetGroup(group.SecurityId);
                Users.DeleteGroup(group);
                // Comparing the deleted group with the root must report a difference named
                // IsDeleted.
                Assert.Contains(group.GetDifferences(Users.RootGroup), d => d.Name == "IsDeleted");
                // Writes the deletion so the group does not stay in the database.
                Users.SaveChanges(false);
            }
        }

        [Fact]
        public void ClaimReadsBackTheXmlItWrites()
        {
            var claim = new SecurityClaim(1, Guid.NewGuid(), Guid.NewGuid(), UserRight.ViewUser, Permission.Allow, true);
            var xml = new StringBuilder();
            using (var writer = XmlWriter.Create(xml)) ((IXmlSerializable)claim).WriteXml(writer);
            // The target starts with other values (profile 2, empty ids, Deny), so the asserts
            // pass only if ReadXml overwrites them.
            var read = new SecurityClaim(2, Guid.Empty, Guid.Empty, UserRight.ViewUser, Permission.Deny, true);
            ((IXmlSerializable)read).ReadXml(XmlReader.Create(new StringReader(xml.ToString())));
            Assert.Equal(claim.PrincipalID, read.PrincipalID);
            Assert.Equal(claim.ResourceID, read.ResourceID);
            Assert.Equal(Permission.Allow, read.Permission);
        }

        [Fact]
        public void ClientIgnoringContextChangesInvalidatesOnlyOnResume()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-8", out group);
                m_fixture.StartHost();
                var ws = new SeerWSClient(user.Name, "pw-8");
                var client = ws.Login();
                // Counts how often SecurityContextInvalidated is raised.
                int invalidated = 0;
                client.SecurityContextInvalidated += (s, e) => invalidated++;
                client.IgnoreSecurityContextChanges = true;
                // Announces a change for the client's current token while changes are being
                // ignored; no event may fire yet.
                client.HandleSecurityContextChanged(ws.SecurityWS.GetSerializedToken().TokenId);
                Assert.Equal(0, invalidated);
                client.IgnoreSecurityContextChanges = false;
                // Clearing the flag raises the deferred invalidation exactly once.
                Assert.Equal(1, invalidated);
            }
        }
    }
}
