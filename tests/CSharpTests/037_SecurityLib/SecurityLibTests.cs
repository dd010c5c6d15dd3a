// Jobs of 037_SecurityLib on MariaDB (db/037_securitylib.sql loaded): users and groups, login, tokens, rights, claims, profiles.
using System;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using Seer.BaseLibCS;
using Seer.DataAccess.SecurityLib;
using SecurityLib;
using SecurityLib.Server;
using UserModel;
using UserModel.Server;
using Xunit;

namespace CSharpTests.SecurityLib037
{
    public class SecurityLibTests
    {
        static readonly object s_lock = new object();
        static CSecurityManager Sec;
        static CUserManager Users;

        static void Login(string name, string password)
        {
            var token = Sec.Authenticate(new Credentials(name, password));
            Thread.CurrentPrincipal = new SeerPrincipal(new GenericIdentity(name), Sec.GetSerializedToken(token).GetPrincipalToken());
        }

        static SecurityLibTests()
        {
            DbUtils.SetSettingGlobal("System", "Password", "sys-037");
            Sec = CSecurityManager.GetSecurityManager();
            Users = CUserManager.GetUserManager();
        }

        /// <summary>Makes a group under the root holding a new user; the group is allowed ViewUser and denied DeleteUser on the root.</summary>
        static CUserBase NewUserInGroup(string password, out CUserGroupBase group)
        {
            Login(CSecurityManagerBase.SYSTEM_USERNAME, "sys-037");
            group = Users.CreateGroup(Users.RootGroup);
            var user = Users.CreateUser(group);
            user.Name = "u" + Guid.NewGuid().ToString("N").Substring(0, 8);
            user.Password = password;
            Users.SaveChanges(false);
            var maker = new ClaimMaker();
            maker.MakeClaim(group.SecurityId, Users.RootGroup.SecurityId, Sec.ActiveSecurityProfile.ID, UserRight.ViewUser.ID, Permission.Allow);
            maker.MakeClaim(group.SecurityId, Users.RootGroup.SecurityId, Sec.ActiveSecurityProfile.ID, UserRight.DeleteUser.ID, Permission.Deny);
            maker.Save();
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
                Assert.True(Sec.HasRight(user.Name, user, UserRight.ViewUser));
                Assert.False(Sec.HasRight(user.Name, user, UserRight.DeleteUser));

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
                maker.MakeClaim(group.SecurityId, user.SecurityId, Sec.ActiveSecurityProfile.ID, UserRight.DeleteUser.ID, Permission.Allow);
                maker.Save();
                Thread.Sleep(500);
                Assert.False(Sec.HasRight(user.Name, user, UserRight.DeleteUser));
            }
        }

        [Fact]
        public void SavedClaimInvalidatesTokensOfGroupMembers()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-3", out group);
                var token = Sec.Authenticate(new Credentials(user.Name, "pw-3"));
                Assert.Contains(token, CSecurityManagerDAL.GetTokenIDs(30));

                var maker = new ClaimMaker();
                maker.MakeClaim(group.SecurityId, Users.RootGroup.SecurityId, Sec.ActiveSecurityProfile.ID, UserRight.EditSettings.ID, Permission.Allow);
                maker.Save();
                for (int i = 0; i < 50 && CSecurityManagerDAL.GetTokenIDs(30).Contains(token); i++) Thread.Sleep(100);
                Assert.DoesNotContain(token, CSecurityManagerDAL.GetTokenIDs(30));
            }
        }

        [Fact]
        public void SwitchActiveProfileDropsStoredTokens()
        {
            lock (s_lock)
            {
                CUserGroupBase group;
                var user = NewUserInGroup("pw-4", out group);
                var token = Sec.Authenticate(new Credentials(user.Name, "pw-4"));
                var session = Sec.CreateProfileSession();
                if (Sec.GetProfile(2) == null)
                {
                    session.ProfileTable.Rows.Add(2, "Night");
                    session.Save();
                }
                var before = Sec.ActiveSecurityProfile.ID;
                Sec.SetActiveProfile(before == 1 ? 2 : 1);
                Assert.Equal(before == 1 ? 2 : 1, Sec.ActiveSecurityProfile.ID);
                Assert.Equal((before == 1 ? 2 : 1).ToString(), ConfigUtils.GetSettingGlobal("Security", "SecurityProfile", ""));
                Assert.DoesNotContain(token, CSecurityManagerDAL.GetTokenIDs(30));
                Sec.SetActiveProfile(1);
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
                var c = Users.CreateUser(pool1);
                c.Name = a.Name + "c";
                c.Password = "pw-c";
                var guarded = Users.CreateUser(Users.RootGroup);
                guarded.Name = a.Name + "t";
                guarded.TwoManRuleUserGroupPool1ID = pool1.SecurityId;
                guarded.TwoManRuleUserGroupPool2ID = pool2.SecurityId;
                Users.SaveChanges(false);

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
                using (var host = new SeerWSHost(Sec, 50370))
                {
                    var client = SecurityLib.Client.CSecurityManager.CreateSecurityManager(host, host, TimeSpan.FromSeconds(30), null);
                    host.Credential = new System.Net.NetworkCredential(user.Name, "wrong");
                    Assert.Throws<System.Web.Services.Protocols.SoapException>(() => client.Initialize());

                    host.Credential = new System.Net.NetworkCredential(user.Name, "pw-5");
                    client.Initialize();
                    Assert.Equal(user.Name, client.GetCurrentPrincipal().Identity.Name);
                    Assert.Equal(Sec.ActiveSecurityProfile.ID, client.ActiveSecurityProfile.ID);
                    Assert.True(client.HasRight(user, UserRight.ViewUser));
                    Assert.Throws<UnauthorizedAccessException>(() => client.DemandRight(user, UserRight.DeleteUser));
                }
            }
        }
    }
}
