// The user/group tree control of 037_SecurityLib (UCUserGraph): shows the user model that the client user manager reads
// through the SeerWS stand-in; a user dropped onto a group becomes a member, a node moved in the tree leaves its old
// group, and the server's user manager shows it once the control saves. Runs under xvfb.
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;
using DevExpress.XtraTreeList.Nodes;
using Seer.BaseLibCS;
using SecurityLib;
using SecurityLib.Server;
using UserModel;
using UserModel.Server;
using UserModel.UserControls;
using Xunit;

namespace CSharpTests.SecurityLib037
{
    public class UserGraphTests : IClassFixture<SecurityLibFixture>
    {
        readonly SecurityLibFixture m_fixture;

        public UserGraphTests(SecurityLibFixture fixture) { m_fixture = fixture; }

        static TreeListNode Find(System.Collections.Generic.IEnumerable<TreeListNode> nodes, Guid id)
        {
            foreach (var n in nodes)
            {
                if (((CUserModelBase)n.Tag).SecurityId == id) return n;
                var found = Find(n.Nodes, id);
                if (found != null) return found;
            }
            return null;
        }

        static void Drop(UCUserGraph graph, Type format, object dragged, TreeListNode onto)
        {
            var data = new DataObject();
            data.SetData(format, dragged);
            var at = graph.GraphTreeList.PointToScreen(new Point(onto.Bounds.X + 2, onto.Bounds.Y + onto.Bounds.Height / 2));
            typeof(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(graph.GraphTreeList, new object[] { new DragEventArgs(data, 0, at.X, at.Y, DragDropEffects.Copy, DragDropEffects.Copy) });
        }

        [Fact]
        public void UserDroppedOntoGroupBecomesMember()
        {
            var sec = CSecurityManager.GetSecurityManager();
            var users = CUserManager.GetUserManager();
            var token = sec.Authenticate(new Credentials(CSecurityManagerBase.SYSTEM_USERNAME, SecurityLibFixture.SystemPassword));
            Thread.CurrentPrincipal = new SeerPrincipal(new GenericIdentity(CSecurityManagerBase.SYSTEM_USERNAME), sec.GetSerializedToken(token).GetPrincipalToken());
            var admin = users.CreateUser(users.AdministratorGroup);
            admin.Name = "g" + Guid.NewGuid().ToString("N").Substring(0, 8);
            admin.Password = "pw-8";
            var from = users.CreateGroup(users.RootGroup);
            var to = users.CreateGroup(users.RootGroup);
            var member = users.CreateUser(from);
            member.Name = admin.Name + "m";
            users.SaveChanges(false);

            m_fixture.StartHost();
            var host = new SeerWSClient(admin.Name, "pw-8");
            using (var form = new Form())
            {
                var clientSec = host.Login();
                var client = UserModel.Client.CUserManager.CreateUserManager(host, admin.Name, TimeSpan.FromSeconds(30));
                client.SetSecurityManager(clientSec);
                client.Initialize();

                var graph = new UCUserGraph { Dock = DockStyle.Fill };
                form.Controls.Add(graph);
                form.Show();
                graph.Attach(client);
                // Every node shown, so that each drop point lies on its node (a node under a collapsed group has no place).
                graph.GraphTreeList.ExpandAll();
                Application.DoEvents();
                var toNode = Find(graph.GraphTreeList.Nodes, to.SecurityId);
                var memberNode = Find(graph.GraphTreeList.Nodes, member.SecurityId);
                Assert.Equal(from.SecurityId, ((CUserModelBase)memberNode.ParentNode.Tag).SecurityId);
                Assert.Null(Find(toNode.Nodes, member.SecurityId));

                // Onto a user, not a group: nothing changes.
                Drop(graph, typeof(CUserGroupBase), client.GetGroup(to.SecurityId), memberNode);
                Assert.Null(Find(memberNode.Nodes, to.SecurityId));

                // A user from outside the tree is added to the group; a node dragged in the tree leaves its old group.
                Drop(graph, typeof(CUserBase), client.GetUser(member.SecurityId), toNode);
                Assert.NotNull(Find(toNode.Nodes, member.SecurityId));
                Assert.True(client.IsUserInGroup(client.GetUser(member.SecurityId), client.GetGroup(to.SecurityId)));
                Drop(graph, typeof(TreeListNode), memberNode, toNode);
                Assert.False(client.IsUserInGroup(client.GetUser(member.SecurityId), client.GetGroup(from.SecurityId)));
                graph.Save();
            }
            for (int i = 0; i < 50 && !users.IsUserInGroup(users.GetUser(member.Name), users.GetGroup(to.SecurityId)); i++)
            {
                Thread.Sleep(100);
                users.Refresh();
            }
            Assert.True(users.IsUserInGroup(users.GetUser(member.Name), users.GetGroup(to.SecurityId)));
            Assert.False(users.IsUserInGroup(users.GetUser(member.Name), users.GetGroup(from.SecurityId)));
        }
    }
}
