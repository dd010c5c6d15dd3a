/*
 * Tests UCommon's service base classes, its socket, its converters and its security helpers
 * against the IS2000 database. Driver and AccessDriver subclass the base services and record what
 * the base code hands them in Lines or Calls. Each is expected to find its driver row by driver
 * type and this machine's name, so every test first writes that row through Sql. Command lines
 * reach ExecuteCommand from controller_commands rows and .cm0 files, or directly through Run, and
 * Line builds numeric command lines field by field. The socket tests pair a USocket with a
 * loopback TcpListener.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using MySqlConnector;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;
using UCommon.Miscellaneous;
using Xunit;

namespace CSharpTests.UCommon034
{
    // Needs db/setup.sh (database IS2000 and the registry settings UConstants loads).
    public class UCommonTests
    {
        internal static object Sql(string sql, params object[] values)
        {
            using (var c = new MySqlConnection("Server=127.0.0.1;Database=IS2000;UID=is2000;PWD=is2000"))
            using (var cmd = new MySqlCommand(sql, c))
            {
                c.Open();
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// A minimal service whose hooks all do nothing except ExecuteCommand, which collects each
        /// command line into Lines.
        /// </summary>
        class Driver : UBaseService
        {
            public List<string> Lines = new List<string>();
            /// <summary>
            /// 34001 matches the driver_type in the rows the tests write; the command folder sits
            /// under the driver's local path and is written with backslashes.
            /// </summary>
            public Driver() : base(34001, "UCommon test driver") { CommandFolderPath = LocalDriverPath + "\\Commands\\"; }
            public string Folder => LocalDriverPath;
            public void Watch() => StartCommandWatcher();
            public bool Record(string code, string address) =>
                RecordEvent(new UEventArgs { EventCode = code, Data2 = "test" }, address, "Door 1", "D1", "tester", 1, "Group 1", 0, "Door");
            protected override void LicenseCheck() { }
            protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint id) => null;
            protected override void ProcessSingleEvent(UEventArgs msg) { }
            /// <summary>
            /// The lock guards Lines against additions made at the same time.
            /// </summary>
            protected override void ExecuteCommand(List<string> lines) { lock (Lines) Lines.AddRange(lines); }
            protected override void PollController(uint id, bool start) { }
        }

        [Fact]
        public void DriverFindsRowFoldersCommandsAndRecordsEventAlarmState()
        {
            Sql("REPLACE INTO drivers (driver_id, computer_name, driver_type) VALUES (341, @p0, '34001')", Dns.GetHostName());
            Sql("REPLACE INTO event_descriptions (event_id, log_type, description) VALUES ('IO002', 50, 'Output on')");
            Sql("DELETE FROM events WHERE address = '341.1.0.O2'; DELETE FROM alarms WHERE address = '341.1.0.O2'; DELETE FROM states WHERE address = '341.1.0.O2'");
            var d = new Driver();
            // DriverId is static and is expected to come from the row that has this host's name
            // and type 34001.
            Assert.Equal(341, UBaseService.DriverId);
            // The path is built with backslashes, and replacing them gives a path that this system
            // can check.
            Assert.True(Directory.Exists(d.Folder.Replace('\\', '/') + "/Commands"));

            Sql("INSERT INTO controller_commands (address, cmd) VALUES ('341.1', 'from database')");
            File.WriteAllText(d.Folder.Replace('\\', '/') + "/Commands/test.cm0", "from file\n");
            d.Watch();
            // Up to 200 polls of 100 ms each, stopping once both command lines have arrived.
            for (int i = 0; i < 200 && d.Lines.Count < 2; i++) Thread.Sleep(100);
            d.StopService = true;
            Assert.Contains("from database", d.Lines);
            Assert.Contains("from file", d.Lines);
            // A command row is expected to be deleted once it has run.
            Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM controller_commands WHERE address = '341.1'")));

            Assert.True(d.Record("IO002", "341.1.0.O2"));
            Assert.Equal(1L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM events WHERE address = '341.1.0.O2' AND event_id = 'IO002'")));
            Assert.Equal("Active", Sql("SELECT status FROM alarms WHERE address = '341.1.0.O2'"));
            // IO002, seeded with log type 50, is expected to give an Active alarm and state 1 for
            // the output.
            Assert.Equal(1, Convert.ToInt32(Sql("SELECT state FROM states WHERE address = '341.1.0.O2'")));
            // The driver's stop marks its controllers offline.
            Sql("REPLACE INTO controllers (address, cstatus) VALUES ('341.1', 1)");
            d.Record("HS002", "341");
            Assert.Equal(0, Convert.ToInt32(Sql("SELECT cstatus FROM controllers WHERE address = '341.1'")));
        }

        [Fact]
        public void FailedDatabaseCommandRowIsDeletedAndLaterRowsRun()
        {
            // Driver row 343, so that this driver's command folder is not the other test's.
            Sql("DELETE FROM drivers WHERE driver_type = '34001'; INSERT INTO drivers (driver_id, computer_name, driver_type) VALUES (343, @p0, '34001')", Dns.GetHostName());
            // The row without a command fails; it and the row after it leave the table.
            Sql("INSERT INTO controller_commands (address, cmd) VALUES ('343.1', NULL), ('343.1', 'after a failed row')");
            var d = new Driver();
            d.Watch();
            // Loops for up to 10 seconds while any rows for 343.1 remain.
            for (int i = 0; i < 100 && Convert.ToInt64(Sql("SELECT COUNT(*) FROM controller_commands WHERE address = '343.1'")) > 0; i++) Thread.Sleep(100);
            d.StopService = true;
            // The driver row is removed before the assertion, so a failing check does not leave it
            // behind.
            Sql("DELETE FROM drivers WHERE driver_id = 343");
            Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM controller_commands WHERE address = '343.1'")));
        }

        class AccessDriver : UBaseAccessControlService, IAccessControlService
        {
            public List<string> Calls = new List<string>();
            public AccessDriver() : base(34002, "UCommon access test") { }
            /// <summary>
            /// Exposes the protected licensed door count for the panel arithmetic in the licence
            /// test.
            /// </summary>
            public static int Licensed => LicensedDoorCount;
            public void Run(params string[] lines) => ExecuteCommand(lines.ToList());
            public void Event(UEventArgs e) => ProcessSingleEvent(e);
            /// <summary>
            /// Disposes the base class's three watcher timers so that a started driver stops
            /// polling after the test.
            /// </summary>
            public void Halt() { DatabaseCommandWatcherTimer.Dispose(); CommandFolderWatcherTimer.Dispose(); FileCommandWatcherTimer.Dispose(); }
            void Log(string s) { lock (Calls) Calls.Add(s); }
            protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint id) => null;
            protected override void PollController(uint id, bool start) { }
            protected override void ExecuteReaderCommand(uint c, string door, int mode) => Log($"reader {c} {door} {mode}");
            protected override void MomentaryUnlock(uint c, string door) => Log($"unlock {c} {door}");
            protected override void ExecuteControlPointCommand(uint c, uint sub, string dev, RelayMode mode, int pulse) => Log($"output {c} {dev} {mode} {pulse}");
            protected override void PopulateInitialControllers() => Log("populate");
            protected override void LoadAdditionalSettings() { }
            protected override void ProcessUpgradeFirmware(uint c, uint sub, string file) => Log($"firmware {c} {sub} {file}");
            protected override void ProcessResetController(uint c) => Log($"reset {c}");
            protected override void ProcessRebootController(uint c) => Log($"reboot {c}");
            protected override void ProcessExecuteMacro(uint c, int macro) => Log($"macro {c} {macro}");
            protected override void ProcessTimeScheduleCommand(uint c, uint ts, ScheduleCommand cmd) => Log($"schedule {c} {ts} {cmd}");
            protected override void ProcessSetControllerTime(uint c, bool dst, bool ntp, List<string> servers) => Log($"time {c}");
            protected override void ProcessMaskInput(uint c, int input, bool mask) => Log($"maskinput {c} {input} {mask}");
            protected override void ProcessMaskContact(uint c, ushort input, DoorMaskType mask) => Log($"maskcontact {c} {input} {mask}");
            protected override void SetDriverProperties() { }
            /// <summary>
            /// Each download hook logs fields of the first item in its list, which shows which line
            /// field ended up where.
            /// </summary>
            public void ProcessDownloadCardFormat(uint c, List<CardFormat> f) => Log($"formats {f[0].ID} {f[0].NumBits}");
            public void ProcessDownloadPersonnel(uint c, List<Personnel> u, bool full) => Log($"users {u[0].Credentials[0].CardNumber} {u[0].Credentials[0].PIN}");
            public void ProcessDownloadSchedule(uint c, List<TimeSchedule> t, bool full) => Log($"schedules {t[0].ScheduleID} {t[0].Intervals.Count}");
            public void ProcessDownloadACL(uint c, List<AccessLevel> a, bool full) => Log($"acls {a[0].AccessLevelID}");
            public void ProcessDownloadHardware(uint c, List<Input> i, List<Output> o, List<Reader> r, List<AccessPoint> d, List<SubController> s, bool full) =>
                Log($"hardware {i.Count} {o.Count} {r.Count} {d.Count}");
            public void ProcessDownloadHoliday(uint c, List<Holiday> h) => Log($"holidays {h.Count}");
            public void ProcessDownloadTriggersAndMacros(uint c, List<Trigger> t, List<Procedure> p, List<int> clear) => Log($"triggers {t[0].TriggerId} {p[0].ProcedureId}");
            public void ProcessDeleteCredential(uint c, List<Personnel> u) => Log($"delete {u[0].ID} {u[0].Credentials[0].CardNumber}");
        }

        /// <summary>
        /// Builds a line of length space-separated fields: field 0 holds the code, the listed
        /// indices hold their values, and all others are "0". For example, Line(117, 19, (3, "9"),
        /// (5, "3")) gives "117 0 0 9 0 3" followed by thirteen more "0" fields.
        /// </summary>
        static string Line(int code, int length, params (int index, string value)[] set)
        {
            var f = Enumerable.Repeat("0", length).ToArray();
            f[0] = code.ToString();
            foreach (var (i, v) in set) f[i] = v;
            return string.Join(" ", f);
        }

        [Fact]
        public void CommandFileLinesBecomeObjectsAndDriverCalls()
        {
            Sql("REPLACE INTO drivers (driver_id, computer_name, driver_type) VALUES (342, @p0, '34002')", Dns.GetHostName());
            var d = new AccessDriver();
            // Download lines are gathered, then handed over per kind.
            d.Run(Line(304, 48, (1, "7"), (3, "1"), (4, "12345"), (6, "\"1234\""), (7, "5")),
                Line(1102, 17, (3, "2"), (8, "26"), (15, "16")),
                "1103 0 1 3 2 1 127 800 1700",
                Line(1104, 9, (3, "1"), (4, "2025"), (5, "12"), (6, "25"), (8, "1")),
                "116 0 1 5 3",
                "110 0 1 0 1 1 5 5", "111 0 1 0 1 1", "112 0 1 0 1 R1 0 7 1",
                Line(115, 38, (2, "1"), (3, "1"), (7, "1"), (9, "-1"), (14, "-1"), (17, "-1"), (19, "-1")),
                Line(117, 19, (3, "9"), (5, "3")),
                "118 0 1 3 6 1 2");
            // The calls come in a fixed order by kind, hardware first and triggers last, not in
            // the order of the lines. Most ids come from field 3 of their line, such as 2 in the
            // 1102 line and 9 in the 117 line, and the quoted "1234" arrives as PIN 1234 without
            // its quotes.
            Assert.Equal(new[] { "hardware 1 1 1 1", "formats 2 26", "schedules 3 1", "holidays 1", "acls 5", "users 12345 1234", "triggers 9 3" }, d.Calls);
            d.Calls.Clear();
            // Device lines call the driver at once. Enum values print by their own name, which one of
            // several names of a value ToString gives is not fixed.
            d.Run("307 1 1.0.O1 3 5", "308 1 1.0.R1 2", "309 1 4 1", "310 1 4 0", "311 1 D1", "306 1 2 1", "314 1 7",
                "313 1 2 4", "301 1", "322 1", "206 1 0 fw.bin", "302 1", "2305 1 12345 7 9");
            // The thirteen device lines give thirteen calls in line order; "2305 1 12345 7 9" is
            // expected as a delete of record 9 with card 12345.
            Assert.Equal(new[] { $"output 1 1.0.O1 {RelayMode.Momentary} 5", "reader 1 1.0.R1 2", $"maskcontact 1 4 {DoorMaskType.MaskDoorForced}", $"maskcontact 1 4 {DoorMaskType.StrikeNormal}",
                "unlock 1 D1", "maskinput 1 2 True", "macro 1 7", $"schedule 1 2 {ScheduleCommand.Enabled}", "reboot 1", "reset 1", "firmware 1 0 fw.bin", "time 1",
                "delete 9 12345" }, d.Calls);
        }

        [Fact]
        public void SingleAccessLevelAndDayFirstHoliday()
        {
            Sql("REPLACE INTO drivers (driver_id, computer_name, driver_type) VALUES (342, @p0, '34002')", Dns.GetHostName());
            // Driver 342 together with the 3 in the singleacl line matches region address 342.3,
            // and access level 17 has a single reader entry.
            Sql("REPLACE INTO regions (address, region_id) VALUES ('342.3', 342); REPLACE INTO acl_descriptions (region_id, acl_id, description) VALUES (342, 17, 'Level 17')");
            Sql("REPLACE INTO acl (acl_id, region_id, device_address, time_schedule) VALUES (17, 342, '342.3.0.R1', 2)");
            var culture = Thread.CurrentThread.CurrentCulture;
            try
            {
                var d = new AccessDriver();
                d.Run("singleacl 3 17");
                Assert.Equal(new[] { "acls 17" }, d.Calls);
                d.Calls.Clear();
                // Under a day-first culture, the same holiday line must still give exactly one
                // holiday.
                Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-GB");
                d.Run(Line(1104, 9, (3, "1"), (4, "2025"), (5, "12"), (6, "25"), (8, "1")));
                Assert.Equal(new[] { "holidays 1" }, d.Calls);
            }
            finally
            {
                // The culture and the seeded rows are restored even when an assertion fails.
                Thread.CurrentThread.CurrentCulture = culture;
                Sql("DELETE FROM acl WHERE region_id = 342; DELETE FROM acl_descriptions WHERE region_id = 342; DELETE FROM regions WHERE address = '342.3'");
            }
        }

        [Fact]
        public void LicenceCheckStopsDriverWhenDoorsExceedLicence()
        {
            Sql("REPLACE INTO drivers (driver_id, computer_name, driver_type) VALUES (342, @p0, '34002')", Dns.GetHostName());
            Sql("DELETE FROM controllers WHERE address LIKE '342.%'");
            var d = new AccessDriver();
            // Two doors per download-dialect panel: one panel more than the licence allows.
            Sql("INSERT INTO controllers (address, poll, dialect) SELECT CONCAT('342.', seq), 1, 0 FROM seq_1_to_" + (AccessDriver.Licensed / 2 + 1));
            try
            {
                d.StartDriver();
                // Over the licence, StartDriver is expected to set StopService and never call
                // PopulateInitialControllers.
                Assert.True(d.StopService);
                Assert.DoesNotContain("populate", d.Calls);
            }
            finally { Sql("DELETE FROM controllers WHERE address LIKE '342.%'"); }
            // With the panels deleted, a fresh driver starts and populates, and Halt then stops
            // its timers.
            var ok = new AccessDriver();
            ok.StartDriver();
            ok.Halt();
            Assert.Contains("populate", ok.Calls);
        }

        [Fact]
        public void GrantedCardIsRecordedWithLastUsedAndOfflineResetsStates()
        {
            Sql("REPLACE INTO drivers (driver_id, computer_name, driver_type) VALUES (342, @p0, '34002')", Dns.GetHostName());
            Sql("REPLACE INTO event_descriptions (event_id, log_type, description) VALUES ('PO002', 50, 'Offline')");
            Sql("REPLACE INTO controllers (address, poll, description) VALUES ('342.1', 0, 'Panel 1'); REPLACE INTO devices (address, device_type, description) VALUES ('342.1.0.R1', 'Reader', 'Reader 1')");
            Sql("REPLACE INTO personnel (id, name) VALUES (34201, 'Card Holder'); REPLACE INTO credentials (record_id, record_number, credential_number) VALUES (34201, 1, '342001')");
            Sql("DELETE FROM events WHERE address = '342.1.0.R1'; REPLACE INTO states (address, state) VALUES ('342.1.0.R1', 1)");
            var d = new AccessDriver();
            var at = new DateTime(2026, 12, 15, 8, 28, 48);
            // A reader event for controller 1, device 1 is expected to land on address 342.1.0.R1,
            // and card 342001 in Data2 is the seeded credential, so the event row gets its
            // holder's name.
            d.Event(new UEventArgs { Source = EventSource.Reader, ControllerID = 1, DeviceID = 1, EventCode = "RO001", Data2 = "342001", EventTime = at });
            Assert.Equal("Card Holder", Sql("SELECT name FROM events WHERE address = '342.1.0.R1' AND event_id = 'RO001'"));
            // The holder's last_used is expected to take the event's time exactly.
            Assert.Equal(at, Sql("SELECT last_used FROM personnel WHERE id = 34201"));
            // A panel going offline sets its devices' states to 0 at the minimum date.
            d.Event(new UEventArgs { Source = EventSource.Controller, ControllerID = 1, EventCode = "PO002", EventTime = at });
            // The reader's state, set to 1 above, is expected back at 0 with this fixed
            // last_updated value.
            Assert.Equal(new DateTime(1900, 1, 1, 12, 0, 0), Sql("SELECT last_updated FROM states WHERE address = '342.1.0.R1' AND state = 0"));
        }

        [Fact]
        public void SocketExchangesFrames()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var received = new ManualResetEventSlim();
            // AcceptTcpClient below returns only once this USocket has connected, which happens
            // before BeginRead is called.
            var s = new USocket("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
            // The signal is set only once three bytes are buffered, so a frame that arrives in
            // pieces still completes.
            s.DataAvailable += (o, e) => { if (s.ReceivedDataBuffer.Count >= 3) received.Set(); };
            using (var peer = listener.AcceptTcpClient())
            {
                s.BeginRead();
                s.Enqueue(new byte[] { 0x42, 0x01, 0x62 });
                var buf = new byte[3];
                // The three queued bytes are expected to arrive unchanged at the peer.
                peer.GetStream().Read(buf, 0, 3);
                Assert.Equal(new byte[] { 0x42, 0x01, 0x62 }, buf);
                peer.GetStream().Write(new byte[] { 0x42, 0x02, 0x62 }, 0, 3);
                Assert.True(received.Wait(5000));
                Assert.Equal(new byte[] { 0x42, 0x02, 0x62 }, s.ReceivedDataBuffer.Take(3));
            }
            s.Close();
            listener.Stop();
        }

        [Fact]
        public void SocketKeepsReadingWithNoHandler()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            // No DataAvailable handler is attached, and the buffer must still collect the bytes of
            // both writes.
            var s = new USocket("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
            using (var peer = listener.AcceptTcpClient())
            {
                s.BeginRead();
                peer.GetStream().Write(new byte[] { 0x42, 0x01 }, 0, 2);
                // Waits up to five seconds for the first two bytes, so the third byte is sent only
                // after they have been read.
                for (int i = 0; i < 50 && s.ReceivedDataBuffer.Count < 2; i++) Thread.Sleep(100);
                peer.GetStream().Write(new byte[] { 0x62 }, 0, 1);
                for (int i = 0; i < 50 && s.ReceivedDataBuffer.Count < 3; i++) Thread.Sleep(100);
                Assert.Equal(new byte[] { 0x42, 0x01, 0x62 }, s.ReceivedDataBuffer);
            }
            s.Close();
            listener.Stop();
        }

        [Fact]
        public void TlsSocketSendsNothingPlainBeforeItsTlsStream()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var s = new USocket("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port) { SSLEnabled = true };
            using (var peer = listener.AcceptTcpClient())
            {
                s.Enqueue(new byte[] { 0x42, 0x01, 0x62 });
                // Poll returns false only when nothing has arrived within one second and the
                // connection is still open, so the queued bytes sent in plain text would fail this
                // check.
                Assert.False(peer.Client.Poll(1000000, SelectMode.SelectRead));
            }
            s.Close();
            listener.Stop();
        }

        [Fact]
        public void ConvertersCardFormatsAndEventCopies()
        {
            // Binary 10000000 is 2 to the 7th, 128.
            Assert.Equal("128", UConverter.BinaryToDecimalString("10000000"));
            // The x, a field that is not a number, makes Parse return null rather than a format.
            Assert.Null(CardFormat.Parse("0 12 0 0 0 26 0 0 0 0 8 x 16 9 0 0"));
            var e = new UEventArgs { Source = EventSource.SubController, EventCode = "DO099" };
            e.ExtraData["door"] = "2";
            // The copy constructor is expected to carry Source and the ExtraData entries over.
            var copy = new UEventArgs(e);
            Assert.Equal(EventSource.SubController, copy.Source);
            Assert.Equal("2", copy.ExtraData["door"]);
        }

        [Fact]
        public void EachEncryptionCarriesItsOwnIv()
        {
            var first = USecurity.Aes256CbcEncrypt("door 12 code", "pass phrase");
            var second = USecurity.Aes256CbcEncrypt("door 12 code", "pass phrase");
            // Different ciphertexts for the same text and pass phrase show a fresh IV on each
            // call, and each ciphertext still decrypts.
            Assert.NotEqual(first, second);
            Assert.Equal("door 12 code", USecurity.Aes256CbcDecrypt(second, "pass phrase"));
        }

        [Fact]
        public void SecurityAndTimeZones()
        {
            var secret = USecurity.Aes256CbcEncrypt("door 12 code", "pass phrase");
            Assert.NotEqual("door 12 code", secret);
            Assert.Equal("door 12 code", USecurity.Aes256CbcDecrypt(secret, "pass phrase"));

            // Windows zone ids, as the panels' GMT offset field gives them.
            var eastern = UConverter.GMTOffsetFieldToTimezone(8);
            var utc = UConverter.SpecificTimezoneToUTC(new DateTime(2024, 7, 1, 12, 0, 0), eastern);
            // Noon local time becomes 16:00 UTC, four hours later, because the zone is on daylight
            // time on that day.
            Assert.Equal(new DateTime(2024, 7, 1, 16, 0, 0), utc);
            Assert.Equal("America/New_York", UConverter.WindowsTimeZoneToIANA("Eastern Standard Time"));
            // The POSIX rule for the same zone gives the offset of 5 hours plus the start and end
            // rules of its daylight time.
            Assert.Equal("EST5EDT,M3.2.0,M11.1.0", UConverter.WindowsTimezoneToPosix("Eastern Standard Time"));
        }
    }
}
