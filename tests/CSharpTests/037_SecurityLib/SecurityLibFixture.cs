// Test helpers of 037_SecurityLib. The class fixture keeps the 037 tables (users, groups, claims, tokens, profiles, settings)
// as they were before the class, also in a file until it has put them back after the class (a class whose process Mono
// aborted is run again and puts them back first), sets the system password,
// and starts the SeerWS stand-in the way the README starts it (stopped after the class). SeerWSClient is what a client program hands to the client
// managers: the proxies of that host with the user's credentials.
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Web.Services.Protocols;
using MySqlConnector;
using Seer.BaseLibCS;
using Seer.BaseLibCS.SeerWS;
using SecurityLib.Interfaces;
using SeerInterfaces;

namespace CSharpTests.SecurityLib037
{
    public class SecurityLibFixture : IDisposable
    {
        public const string SystemPassword = "sys-037";
        static readonly string[] Tables =
            { "users", "UserGroup", "UserToUserGroup", "UserGroupToUserGroup", "SecurityClaim", "SecurityToken", "SecurityProfile", "GlobalSettings", "Settings", "Reports" };
        static readonly string SavedFile = Path.Combine(Path.GetTempPath(), "is2000-037-tables.xml");
        readonly DataSet m_saved = new DataSet();
        Process m_host;

        public SecurityLibFixture()
        {
            if (File.Exists(SavedFile))
            {
                var left = new DataSet();
                left.ReadXml(SavedFile, XmlReadMode.ReadSchema);
                Restore(left);
            }
            using (var cn = DbUtils.Open())
                foreach (var t in Tables)
                    new MySqlDataAdapter("SELECT * FROM " + t, cn).Fill(m_saved.Tables.Add(t));
            m_saved.WriteXml(SavedFile, XmlWriteMode.WriteSchema);
            DbUtils.SetSettingGlobal("System", "Password", Utils.EncodeString(SystemPassword));
        }

        public void StartHost()
        {
            if (m_host != null) return;
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/SeerWS/bin/Debug/net48/SeerWS.exe");
            m_host = Process.Start(new ProcessStartInfo("mono", exe + " 50000") { UseShellExecute = false, RedirectStandardOutput = true });
            m_host.StandardOutput.ReadLine();
        }

        public void Dispose()
        {
            if (m_host != null && !m_host.HasExited)
            {
                m_host.Kill();
                m_host.WaitForExit();
            }
            Restore(m_saved);
            File.Delete(SavedFile);
        }

        static void Restore(DataSet saved)
        {
            using (var cn = DbUtils.Open())
            using (var tx = cn.BeginTransaction())
            {
                foreach (DataTable table in saved.Tables)
                {
                    new MySqlCommand("DELETE FROM " + table.TableName, cn, tx).ExecuteNonQuery();
                    var columns = table.Columns.Cast<DataColumn>().ToArray();
                    foreach (DataRow row in table.Rows)
                    {
                        var insert = new MySqlCommand(string.Format("INSERT INTO {0} ({1}) VALUES ({2})", table.TableName,
                            string.Join(",", columns.Select(c => c.ColumnName)), string.Join(",", columns.Select(c => "@" + c.Ordinal))), cn, tx);
                        foreach (var c in columns) insert.Parameters.AddWithValue("@" + c.Ordinal, row[c]);
                        insert.ExecuteNonQuery();
                    }
                }
                tx.Commit();
            }
        }
    }

    class SeerWSClient : ISignalsProvider, ISecurityWSProvider
    {
        readonly NetworkCredential m_credential;

        public SeerWSClient(string user, string password) { m_credential = new NetworkCredential(user, password); }

        public Signals Signals { get { return new Signals { Credentials = m_credential }; } }
        public AmbientValue<Signals> GetAmbientSignals() { return new AmbientValue<Signals>(Signals); }
        public SecurityLib.Proxy.Security.Security SecurityWS { get { return new SecurityLib.Proxy.Security.Security { Credentials = m_credential }; } }

        public SecurityLib.Client.CSecurityManager CreateSecurityManager()
        {
            return SecurityLib.Client.CSecurityManager.CreateSecurityManager(this, this, TimeSpan.FromSeconds(30), null);
        }

        /// <summary>The client's login. A user saved a moment ago is known to the host once it has refreshed its user model
        /// (on ForceServerRefreshUserModel from the saving server), so a refused login is tried again for a while.</summary>
        public SecurityLib.Client.CSecurityManager Login()
        {
            var sec = CreateSecurityManager();
            for (int i = 0; ; i++)
            {
                try { sec.Initialize(); return sec; }
                catch (SoapException) when (i < 50) { Thread.Sleep(200); }
            }
        }
    }
}
