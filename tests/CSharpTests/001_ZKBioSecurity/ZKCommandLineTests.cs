using System;
using System.IO;
using System.Linq;
using System.Net;
using UCommon.Base;
using Xunit;
using static CSharpTests.ZKBioSecurity001.ZKBioSecurityTests;

namespace CSharpTests.ZKBioSecurity001
{
    /// <summary>Driver 202 (type 20000) of this host started as the runner starts it, with the stand-in server's two doors on 127.0.0.1:18099.</summary>
    public sealed class ZKCommandLineFixture : IDisposable
    {
        /// <summary>
        /// Tests hand command lines to the driver by writing this file; File.WriteAllText replaces
        /// its whole content on each write.
        /// </summary>
        internal const string Commands = "/var/lib/is2000/Data/Drivers/202/Commands/zk.cm0";
        /// <summary>
        /// The port and token here must match the port2 and password columns of controller row
        /// 202.1 below. Two doors give door1 on dev1 and door2 on dev2.
        /// </summary>
        public readonly ZKBioSecurity.Server Server = new ZKBioSecurity.Server(18099, "zk-test-token", 2);
        readonly UBaseService driver;

        public ZKCommandLineFixture()
        {
            // Any driver of type 20000 is removed first, so 202 is the only one of that type when
            // it is recorded for this host's name.
            Sql("DELETE FROM drivers WHERE driver_type = '20000'; REPLACE INTO drivers (driver_id, computer_name, driver_type, description) VALUES (202, @p0, '20000', 'ZK test')", Dns.GetHostName());
            // Rows left under 202.* and person 2020's credentials from an earlier run are cleared
            // before seeding. Person 2020 then gets card 61001 as record 1 and card 61002 as
            // record 2.
            Sql("DELETE FROM controllers WHERE address LIKE '202.%'; DELETE FROM sub_controllers WHERE address LIKE '202.%'; DELETE FROM devices WHERE address LIKE '202.%';" +
                "DELETE FROM hardware_properties WHERE address LIKE '202.%'; DELETE FROM events WHERE address LIKE '202.%'; DELETE FROM credentials WHERE record_id = 2020;" +
                "INSERT INTO controllers (address, driver_id, controller_address, poll, EC_1_IP_Address, port2, password, description) VALUES ('202.1', 202, 1, 1, '127.0.0.1', 18099, 'zk-test-token', 'ZK server');" +
                "REPLACE INTO personnel (id, first_name, last_name, name, user_flag, modified_date) VALUES (2020, 'Bo', 'Two', 'Two, Bo', 1, NOW());" +
                "INSERT INTO credentials (id, record_id, record_number, credential_number, facility_code, mobile) VALUES (2020, 2020, 1, '61001', '0', 0), (2021, 2020, 2, '61002', '0', 0)");
            Server.Start();
            // The type is looked up by name in ServiceRunner's assembly. Passing true lets
            // Activator use a non-public constructor.
            driver = (UBaseService)Activator.CreateInstance(typeof(DalleMex.ServiceRunner).Assembly.GetType("DalleMex.ZK.ZKBioSecurityDriver"), true);
            driver.StartDriver();
            // The fixture is ready only once controller 202.1 has 2 sub_controllers rows, matching
            // the server's door count of 2.
            WaitFor(() => Convert.ToInt64(Sql("SELECT COUNT(*) FROM sub_controllers WHERE controller_address = '202.1'")) == 2);
        }

        public void Dispose()
        {
            // The driver is asked to stop and the listener is closed before every seeded row,
            // including personnel 2020, is deleted.
            driver.StopService = true;
            Server.Stop();
            Sql("DELETE FROM drivers WHERE driver_id = 202; DELETE FROM controllers WHERE address LIKE '202.%'; DELETE FROM sub_controllers WHERE address LIKE '202.%';" +
                "DELETE FROM devices WHERE address LIKE '202.%'; DELETE FROM hardware_properties WHERE address LIKE '202.%'; DELETE FROM events WHERE address LIKE '202.%';" +
                "DELETE FROM credentials WHERE record_id = 2020; DELETE FROM personnel WHERE id = 2020");
        }
    }

    public class ZKCommandLineTests : IClassFixture<ZKCommandLineFixture>
    {
        readonly ZKBioSecurity.Server server;
        public ZKCommandLineTests(ZKCommandLineFixture f) { server = f.Server; }

        /// <summary>
        /// Items returns deep copies, so each call reads the server's current state. The result is
        /// null while no person with pin 2020 exists.
        /// </summary>
        static Newtonsoft.Json.Linq.JObject Person(ZKBioSecurity.Server s) => s.Items("persons").FirstOrDefault(p => (string)p["pin"] == "2020");

        [Fact]
        public void RemovedCredential_LeavesTheOthersOnThePerson_AndTheLastTakesThePerson()
        {
            // Both credentials of person 2020 are sent together. The assertions expect 61001 to
            // become cardNo and 61002 to become supplyCards.
            File.WriteAllText(ZKCommandLineFixture.Commands, UserLine(2020, 1, "61001", 0) + "\n" + UserLine(2021, 1, "61002", 0) + "\n");
            Assert.True(WaitFor(() => (string)Person(server)?["supplyCards"] == "61002"));
            Assert.Equal("61001", (string)Person(server)["cardNo"]);

            // The second card is removed in IS2000 (its row goes, then 2305 names it): the first card stays, alone.
            Sql("DELETE FROM credentials WHERE id = 2021");
            File.WriteAllText(ZKCommandLineFixture.Commands, "2305 1 61002 2021 2020\n");
            Assert.True(WaitFor(() => Person(server)?["supplyCards"] == null));
            Assert.Equal("61001", (string)Person(server)["cardNo"]);

            // The last card is removed: the person goes.
            Sql("DELETE FROM credentials WHERE id = 2020");
            File.WriteAllText(ZKCommandLineFixture.Commands, "2305 1 61001 2020 2020\n");
            Assert.True(WaitFor(() => Person(server) == null));
        }

        [Fact]
        public void DoorCommands_ReadTheReaderChannelOf008()
        {
            // 311 001 2: sub 1, reader 1 (channel 2) is door 1; door 2 stays shut.
            File.WriteAllText(ZKCommandLineFixture.Commands, "311 001 2\n");
            // Items("doors") keeps creation order, so index 0 is door1 and index 1 is door2.
            Assert.True(WaitFor(() => (string)server.Items("doors")[0]["relay"] == "1"));
            Assert.Equal("0", (string)server.Items("doors")[1]["relay"]);

            // 308 001 4 2: unlock of channel 4 (sub 2, reader 1), door 2.
            File.WriteAllText(ZKCommandLineFixture.Commands, "308 001 4 2\n");
            Assert.True(WaitFor(() => (string)server.Items("doors")[1]["relay"] == "1"));
        }
    }
}
