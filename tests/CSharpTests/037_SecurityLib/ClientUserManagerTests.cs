// The client user manager of 037_SecurityLib: reads and saves the user model through Signals GetUserModel/UpdateUserModel
// (the SeerWS stand-in answering with its server-side user manager).
using System;
using System.Security.Principal;
using System.Threading;
using Seer.BaseLibCS;
using SecurityLib;
using SecurityLib.Server;
using UserModel.Server;
using Xunit;

namespace CSharpTests.SecurityLib037
{
    /// <summary>
    /// Relies on the fixture for the running host and for the tables it puts back after the class.
    /// </summary>
    public class ClientUserManagerTests : IClassFixture<SecurityLibFixture>
    {
        readonly SecurityLibFixture m_fixture;

        public ClientUserManagerTests(SecurityLibFixture fixture) { m_fixture = fixture; }

        [Fact]
        public void ClientReadsAndSavesTheUserModelThroughTheWebService()
        {
            // Logged in as system on the server-side managers, the test saves an administrator
            // with a random eight-character name so that runs do not clash.
            var sec = CSecurityManager.GetSecurityManager();
            var users = CUserManager.GetUserManager();
            var token = sec.Authenticate(new Credentials(CSecurityManagerBase.SYSTEM_USERNAME, SecurityLibFixture.SystemPassword));
            Thread.CurrentPrincipal = new SeerPrincipal(new GenericIdentity(CSecurityManagerBase.SYSTEM_USERNAME), sec.GetSerializedToken(token).GetPrincipalToken());
            var admin = users.CreateUser(users.AdministratorGroup);
            admin.Name = "a" + Guid.NewGuid().ToString("N").Substring(0, 8);
            admin.Password = "pw-6";
            users.SaveChanges(false);

            // StartHost starts the host only once and returns at once on later calls.
            m_fixture.StartHost();
            var host = new SeerWSClient(admin.Name, "pw-6");
            var clientSec = host.Login();
            // The security manager from Login is set on the client manager before Initialize,
            // which loads the model for the logged-in admin.
            var client = UserModel.Client.CUserManager.CreateUserManager(host, admin.Name, TimeSpan.FromSeconds(30));
            client.SetSecurityManager(clientSec);
            client.Initialize();
            Assert.Equal(admin.SecurityId, client.CurrentUser.SecurityId);
            Assert.True(client.IsUserInGroup(client.CurrentUser, client.AdministratorGroup));

            // A user created through the client in SymphonyUsersGroup must be saved back through
            // the host.
            var user = client.CreateUser(client.SymphonyUsersGroup);
            user.Name = admin.Name + "c";
            user.Password = "pw-7";
            Assert.True(client.SaveChanges(false));
            // Polls the server-side manager up to 50 times, 100 ms apart (about five seconds),
            // refreshing each time until the client's save shows up.
            for (int i = 0; i < 50 && users.GetUser(admin.Name + "c") == null; i++)
            {
                Thread.Sleep(100);
                users.Refresh();
            }
            Assert.True(users.IsUserInGroup(users.GetUser(admin.Name + "c"), users.SymphonyUsersGroup));
            // The password saved through the client must work for authentication on the server
            // side.
            Assert.NotEqual(Guid.Empty, sec.Authenticate(new Credentials(admin.Name + "c", "pw-7")));
        }
    }
}
