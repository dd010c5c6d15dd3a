/*
 * Runs the cloud drivers end to end. Each test starts a local cloud server on a free port, seeds
 * the database with that server's address through the shared Sql helper, and starts the runner
 * with StartRunner. It then polls the database, or the cloud's stored records, until the expected
 * rows appear. The finally block sends `fin`, deletes every row the driver or the test wrote under
 * the driver's address prefix, and removes the driver's data folder. Cleanup sits inside the using
 * block, so the cloud server stays up while the runner stops.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;
using static CSharpTests.DalleMex035.DalleMexRunnerTests;

namespace CSharpTests.DalleMex035
{
    /// <summary>
    /// The Torus and iLoq drivers of the DalleMex runner (drivers rows 313 and 314 of this host) against their cloud stand-ins:
    /// a cabinet's event becomes an events row, a user line a person and a key in the lock cloud.
    /// </summary>
    public class CloudDriverTests
    {
        [Fact]
        public void TorusRunner_RecordsTheCloudsNewEvent_AndStoresItsTime()
        {
            // The server is disposed only after the finally block has stopped the runner and
            // cleaned up.
            using (var cloud = new TorusCloud.CloudServer(FreePort()))
            {
                cloud.AddCabinet("Cabinet 313", 1);
                // Three events of the same second: each becomes a row.
                cloud.AddEvent("ITEM_RETRIEVED", "Cabinet 313", "31313");
                cloud.AddEvent("DOOR_OPENED", "Cabinet 313", "");
                cloud.AddEvent("DOOR_CLOSED_WITHIN_VALID_TIME", "Cabinet 313", "");
                // Clears leftovers from an earlier run before the driver starts.
                // hardware_properties uses '313%' without the dot, so the '313' row itself goes
                // too. It is then re-inserted with the cloud's endpoint bound through @p.
                Sql("DELETE FROM events WHERE address LIKE '313.%'; DELETE FROM devices WHERE address LIKE '313.%'; DELETE FROM sub_controllers WHERE address LIKE '313.%';" +
                    "DELETE FROM controllers WHERE address LIKE '313.%'; DELETE FROM hardware_properties WHERE address LIKE '313%';" +
                    "INSERT INTO hardware_properties (address, propname, stringval) VALUES ('313', 'TorusApiEndpoint', @p)", cloud.Endpoint);
                // StartRunner returns once OnStart has returned. The driver's rows arrive later,
                // so every check below polls with a timeout instead of asserting at once.
                StartRunner(EnabledService.Torus, 5678, 313);
                try
                {
                    // The cabinet's reader: 313.0 is the cabinet the driver added, 0 its sub-controller.
                    Assert.True(DriverProgramTests.WaitFor(() => Convert.ToInt32(Scalar("SELECT COUNT(*) FROM events WHERE address = '313.0.0.R1' AND event_id = 'RO062'")) == 1, 30000));
                    // The two door events may land at any address under 313.0, but together they
                    // must make exactly two rows of the two ids.
                    Assert.True(DriverProgramTests.WaitFor(() => Convert.ToInt32(Scalar("SELECT COUNT(*) FROM events WHERE address LIKE '313.0.%' AND event_id IN ('IO012', 'IO011')")) == 2, 10000));
                    // Before the row exists Scalar returns null, which Convert.ToInt64 turns into
                    // 0. The wait therefore keeps polling until the stored time parses as a
                    // positive number.
                    Assert.True(DriverProgramTests.WaitFor(() => Convert.ToInt64(Scalar("SELECT stringval FROM hardware_properties WHERE address = '313' AND propname = 'LastTorusEvent'")) > 0, 10000));
                }
                finally
                {
                    // Fin's result is ignored here, so a runner that never drains its command rows
                    // still lets the cleanup run.
                    Fin(313);
                    // Also removes the drivers and states rows that StartRunner and the runner
                    // created, which the set-up delete did not touch.
                    Sql("DELETE FROM events WHERE address LIKE '313%'; DELETE FROM devices WHERE address LIKE '313.%'; DELETE FROM sub_controllers WHERE address LIKE '313.%';" +
                        "DELETE FROM controllers WHERE address LIKE '313.%'; DELETE FROM hardware_properties WHERE address LIKE '313%'; DELETE FROM drivers WHERE driver_id = 313; DELETE FROM states WHERE address LIKE '313%'");
                    DriverProgramTests.DeleteDataFolder(313);
                }
            }
        }

        [Fact]
        public void ILoqRunner_PutsAUserLinesPersonAndKeyIntoTheCloud()
        {
            using (var cloud = new ILoqCloud.CloudServer(FreePort(), "<service-code>", "Alex.Sample", "<password>"))
            {
                // The lock the driver must list before the user line is written.
                cloud.AddLock(3140001, "Plant Room");
                // Links credential 31401 to personnel 31400 through record_id. The controller's
                // EC_1_Name carries the cloud URI bound as @p.
                Sql("DELETE FROM devices WHERE address LIKE '314.%'; DELETE FROM sub_controllers WHERE address LIKE '314.%';" +
                    "REPLACE INTO controllers (address, driver_id, controller_address, controller_type, EC_1_Name, poll, dialect) VALUES ('314.1', 314, 1, 88888, @p, 1, 1);" +
                    "REPLACE INTO personnel (id, first_name, last_name, user_flag, modified_date) VALUES (31400, 'Ilo', 'Key', 1, NOW());" +
                    "REPLACE INTO credentials (id, record_id, record_number, credential_number, facility_code, mobile) VALUES (31401, 31400, 1, 314314, 7, 3)", cloud.ServerUri);
                StartRunner(EnabledService.ILoq, 88888, 314);
                try
                {
                    // COUNT(*) comes back as a long, hence the pattern match. One sub-controller
                    // under 314.1 shows the driver has read the lock list before the command file
                    // is dropped in.
                    Assert.True(DriverProgramTests.WaitFor(() => Scalar("SELECT COUNT(*) FROM sub_controllers WHERE address LIKE '314.1.%'") is long n && n == 1, 30000));
                    // A user line (304: credential 31401 on controller 1, card 314314) in the driver's command folder.
                    var line = Enumerable.Repeat("0", 48).ToArray();
                    line[0] = "304"; line[1] = "31401"; line[2] = "1"; line[3] = "1"; line[4] = "314314";
                    // The file ends in CRLF and goes into the driver's own Commands folder under
                    // LocalPath.
                    File.WriteAllText(Path.Combine(UCommon.UConstants.LocalPath, "Data", "Drivers", "314", "Commands", "user.cm0"), string.Join(" ", line) + "\r\n");
                    // Reads Stored under the same lock the checks below take, for up to 45 s.
                    Assert.True(DriverProgramTests.WaitFor(() => { lock (cloud.Stored) return cloud.Stored["Keys"].Count == 1; }, 45000));
                    lock (cloud.Stored)
                    {
                        // Assert.Single fails if the person was stored twice, not only if it is
                        // missing.
                        var person = Assert.Single(cloud.Stored["Persons"]);
                        Assert.Equal("personnel_record_31400", person["ExternalPersonId"]);
                        Assert.Equal("Key", person["LastName"]);
                        var key = cloud.Stored["Keys"][0];
                        // The key must point at the person the cloud created, matched by
                        // Person_ID.
                        Assert.Equal(person["Person_ID"], key["Person_ID"]);
                        Assert.Equal("DraroNex CredId 31401", key["InfoText"]);
                    }
                }
                finally
                {
                    Fin(314);
                    Sql("DELETE FROM devices WHERE address LIKE '314.%'; DELETE FROM sub_controllers WHERE address LIKE '314.%'; DELETE FROM controllers WHERE address = '314.1';" +
                        "DELETE FROM personnel WHERE id = 31400; DELETE FROM credentials WHERE id = 31401; DELETE FROM drivers WHERE driver_id = 314; DELETE FROM events WHERE address LIKE '314%'; DELETE FROM states WHERE address LIKE '314%'");
                    DriverProgramTests.DeleteDataFolder(314);
                }
            }
        }
    }
}
