Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports AxisDevice
Imports MySqlConnector
Imports Xunit
Imports Axis_Service

Namespace AxisService017
    ''' <summary>Driver 1701 with an A8004 door station (controller 1) polled before two A1001 (controllers 2 and 3), each on
    ''' a stand-in; begun behind the licence check as AxisServiceTests: the service's own start (Start_Main, i_Init) and
    ''' Main_Process's command watcher and dispatcher, without its loop (Process2 stops an unlicensed driver).
    ''' Command files are written into the Commands folder while it runs.</summary>
    Public Class AxisServiceJobsFixture
        Implements IDisposable
        Public ReadOnly Devices As AxisDeviceStandIn() = {New AxisDeviceStandIn(18271, "root", "pass17"), New AxisDeviceStandIn(18272, "root", "pass17"), New AxisDeviceStandIn(18273, "root", "pass17")}
        Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "axis017j-" & Guid.NewGuid().ToString("N"))

        Const Cleanup As String = "DELETE FROM drivers WHERE driver_id = 1701; DELETE FROM controllers WHERE driver_id = 1701; DELETE FROM devices WHERE address LIKE '1701.%'; DELETE FROM controller_commands WHERE address LIKE '1701.%';" &
            "DELETE FROM regions WHERE address LIKE '1701.%'; DELETE FROM timeschedules WHERE region_id = 1717; DELETE FROM holidays WHERE region_id = 1717;"

        Public Sub New()
            AxisServiceTests.Sql(Cleanup & "INSERT INTO drivers (driver_id, computer_name, driver_type) VALUES (1701, 'AXIS017J', 26000);" &
                "INSERT INTO controllers (address, driver_id, controller_address, poll, controller_type, EC_1_Name, baud_rate, password, site, gmt_offset, daylight_saving, Area3) VALUES " &
                "('1701.1', 1701, 1, 1, 26004, '127.0.0.1', 18271, 'pass17', 0, 0, 0, 0), ('1701.2', 1701, 2, 1, 26000, '127.0.0.1', 18272, 'pass17', 0, 0, 0, 1), ('1701.3', 1701, 3, 1, 26000, '127.0.0.1', 18273, 'pass17', 0, 0, 0, 0);" &
                "INSERT INTO devices (address, anti_passback, APB_Out_Area) VALUES ('1701.2.0.D1', 1, 3)")
            For Each d In {"Events", "Commands", "CBuffer", "Status", "Data"}
                Directory.CreateDirectory(Path.Combine(WorkDir, d))
            Next
            For Each device In Devices : device.Start() : Next
            AntipassbackControl.Start_Main()
            AntipassbackControl.Set_ConneX(1)
            AntipassbackControl.Driver_ID = 1701 : AntipassbackControl.LocalPath = WorkDir : AntipassbackControl.RemotePath = WorkDir
            SystemUtilities.IS2_Lib.RemotePath = WorkDir
            ReDim AntipassbackControl.Controller(254) : ReDim AntipassbackControl.Write_Status(254) : ReDim AntipassbackControl.PollDriver(254)
            For i = 1 To 3
                ReDim AntipassbackControl.Controller(i).FirstMan(5) : ReDim AntipassbackControl.Controller(i).DoorVerify(5)
            Next
            AntipassbackControl.i_Init("I")
            ' Main_Process sets up the watcher and the dispatcher, and with the flag up skips its loop.
            AntipassbackControl.Shutdown_Flag = True
            AntipassbackControl.Main_Process()
            AntipassbackControl.Shutdown_Flag = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            AxisServiceTests.Sql(Cleanup)
            ' The stand-ins stay up until the process ends, as in AxisServiceTests: stopped first, the driver's event streams
            ' reconnect without pause and the test domain then does not unload.
            Directory.Delete(WorkDir, True)
        End Sub
    End Class

    Public Class AxisServiceJobsTests
        Implements IClassFixture(Of AxisServiceJobsFixture)
        Private ReadOnly F As AxisServiceJobsFixture

        Public Sub New(fixture As AxisServiceJobsFixture)
            F = fixture
        End Sub

        Private Function Kept(device As Integer, kind As String) As List(Of XElement)
            SyncLock F.Devices(device).Stored
                Return If(F.Devices(device).Stored.ContainsKey(kind), F.Devices(device).Stored(kind).Values.ToList(), New List(Of XElement))
            End SyncLock
        End Function

        Private Function Seen(device As Integer, what As String) As Boolean
            SyncLock F.Devices(device).Seen
                Return F.Devices(device).Seen.Contains(what)
            End SyncLock
        End Function

        Private Function Logged() As List(Of String)
            Return Directory.GetFiles(Path.Combine(F.WorkDir, "Events"), "*.evn").Select(Function(p) CStr(SystemUtilities.IS2_Lib.xKeyShow(File.ReadAllText(p), "IMY"))).ToList()
        End Function

        ' A command file as 008 drops it into the Commands folder while the service runs.
        Private Sub Drop(name As String, ParamArray lines As String())
            File.WriteAllText(Path.Combine(F.WorkDir, "Commands", name), String.Join(vbCrLf, lines) & vbCrLf)
        End Sub

        Private Shared Function UserLine(controller As String, card As String) As String
            Dim f(122) As String
            For i = 0 To 122 : f(i) = "0" : Next
            f(0) = "304" : f(2) = controller : f(3) = "1" : f(4) = card : f(6) = "1234" : f(7) = "1" : f(119) = "Ada" : f(120) = "Axis"
            Return String.Join(" ", f)
        End Function

        Private Sub Hold(device As Integer, card As String)
            SyncLock F.Devices(device).Stored
                If Not F.Devices(device).Stored.ContainsKey("Credential") Then F.Devices(device).Stored("Credential") = New Dictionary(Of String, XElement)
                F.Devices(device).Stored("Credential")(card) = XElement.Parse("<Credential><token>" & card & "</token><IdData><Name>CardNr</Name><Value>" & card & "</Value></IdData></Credential>")
            End SyncLock
        End Sub

        Private Function Online(c As Integer) As Boolean
            Return AxisServiceTests.WaitFor(Function() AntipassbackControl.Controller(c).Status = 1, 60)
        End Function

        ' The A8004 door station comes online, and the A1001 polled after it too.
        <Fact>
        Public Sub A8004AndTheControllersAfterItComeOnline()
            Assert.True(Online(1), String.Join(";", F.Devices(0).Seen))
            Assert.True(Online(2) And Online(3), String.Join(";", F.Devices(1).Seen))
        End Sub

        ' A user file written while the service runs is executed: the credential reaches the A1001.
        <Fact>
        Public Sub CommandFileWrittenWhileRunningIsExecuted()
            Assert.True(Online(2))
            Drop("users.002", UserLine("2", "17002"))
            Assert.True(AxisServiceTests.WaitFor(Function() Kept(1, "Credential").Any(Function(c) c.Value.Contains("17002"))), String.Join(";", F.Devices(1).Seen))
        End Sub

        ' A full download (1105) reads the device's credentials and removes the one no user holds; 2305 removes one.
        <Fact>
        Public Sub FullDownloadAnd2305RemoveCredentialsFromTheDevice()
            Assert.True(Online(3))
            Hold(2, "31000") : Hold(2, "31001")
            Drop("full.003", "1105 3", UserLine("3", "31002"))
            Assert.True(AxisServiceTests.WaitFor(Function() Kept(2, "Credential").Any(Function(c) c.Value.Contains("31002")) And Not Kept(2, "Credential").Any(Function(c) c.Value.Contains("31000"))), String.Join(";", F.Devices(2).Seen))
            Drop("remove.003", "2305 3 31002")
            Assert.True(AxisServiceTests.WaitFor(Function() Not Kept(2, "Credential").Any(Function(c) c.Value.Contains("31002"))), String.Join(";", F.Devices(2).Seen))
        End Sub

        ' Reader mode 308 finds door 0's access point and sets its authentication profile.
        <Fact>
        Public Sub ReaderModeReachesTheAccessPoint()
            Assert.True(Online(2))
            Drop("mode.002", "308 2 0 5")
            Assert.True(AxisServiceTests.WaitFor(Function() Seen(1, "soap SetAccessPoint")), String.Join(";", F.Devices(1).Seen))
        End Sub

        ' A credential-token event granted at reader 1 is recorded; taken, it sets anti-passback area 3 on the other A1001
        ' for the card that the device holds under the token.
        <Fact>
        Public Sub GrantedCredentialTokenIsRecordedAndSetsAntipassback()
            Assert.True(Online(2) And Online(3))
            Assert.True(AxisServiceTests.WaitFor(Function() Seen(1, "stream /axis-media/media.amp?video=0&audio=0&event=on")))
            Hold(1, "42424")
            Dim items = "<tt:SimpleItem Name=""AccessPointToken"" Value=""AccessPoint1""/><tt:SimpleItem Name=""CredentialToken"" Value=""42424""/>"
            F.Devices(1).Emit(AxisDeviceStandIn.Notification("tns1:AccessControl/AccessGranted/Credential", items, ""))
            Assert.True(AxisServiceTests.WaitFor(Function() Logged().Any(Function(l) l.Contains("'RO001'") And l.Contains("'1701.2.0.R1'")), 15), String.Join(vbLf, Logged()))
            F.Devices(1).Emit(AxisDeviceStandIn.Notification("tns1:AccessControl/AccessTaken/Credential", items, ""))
            Assert.True(AxisServiceTests.WaitFor(Function() Kept(2, "AntipassbackData").Any(Function(a) a.Value.Contains("42424") And a.Value.Contains("AREA_3")), 15), String.Join(";", F.Devices(2).Seen))
        End Sub

        ' 119 with output 1 linked to door 1 (Area3) builds the action configurations of its two links (IO1High, IO1Low) on a device that has none.
        <Fact>
        Public Sub TriggerRebuildAddsActionConfigurations()
            Assert.True(Online(2))
            Drop("trig.002", "119 2")
            Assert.True(AxisServiceTests.WaitFor(Function() Kept(1, "ActionConfiguration").Any(Function(c) c.Value.Contains("IO1High")) And Kept(1, "ActionConfiguration").Any(Function(c) c.Value.Contains("IO1Low"))), String.Join(";", F.Devices(1).Seen))
        End Sub

        ' A 119 command file, then a controller_commands row 119, with door 1 on output 1 (Area3), then 2 (Area4): each links the
        ' door's forced-open alarm (IO009, reset by IO011) and open-too-long alarm (IO008) to the output's action configurations.
        <Fact>
        Public Sub TriggerRebuildLinksDoorAlarmsToTheOutput()
            Assert.True(Online(3))
            Dim field = Function(x As XElement, name As String) x.Elements().Where(Function(e) e.Name.LocalName = name).Select(Function(e) e.Value).FirstOrDefault()
            Dim linked = Function(rule As String, config As String) Kept(2, "ActionRule").Any(Function(r) field(r, "Name") = rule AndAlso
                Kept(2, "ActionConfiguration").Any(Function(c) field(c, "Name") = config AndAlso field(c, "ConfigurationID") = field(r, "PrimaryAction")))
            ' The command file's 119 (Area3: output 1) queues its triggers as LinkFormC.
            AxisServiceTests.Sql("UPDATE controllers SET Area3 = 2 WHERE address = '1701.3'")
            Drop("trig.003", "119")
            Assert.True(AxisServiceTests.WaitFor(Function() linked("IO009 Door1 Trigger", "IO1High") And linked("IO008 Door1 Trigger", "IO1High")), String.Join(";", F.Devices(2).Seen))
            AxisServiceTests.Sql("UPDATE controllers SET Area3 = 0, Area4 = 2 WHERE address = '1701.3'; INSERT INTO controller_commands (address, cmd) VALUES ('1701.3', '119 0 3')")
            AntipassbackControl.Exec_dbCMDs()
            Assert.True(AxisServiceTests.WaitFor(Function() linked("IO009 Door1 Trigger", "IO2High") And linked("IO009 Door1 Reset", "IO2Low") And linked("IO008 Door1 Trigger", "IO2High")),
                String.Join(";", F.Devices(2).Seen))
            ' A row 119 with only Area3 set (door 0 on output 2) sends door 0's triggers too.
            AxisServiceTests.Sql("UPDATE controllers SET Area3 = 2, Area4 = 0 WHERE address = '1701.3'; INSERT INTO controller_commands (address, cmd) VALUES ('1701.3', '119 0 3')")
            AntipassbackControl.Exec_dbCMDs()
            Assert.True(AxisServiceTests.WaitFor(Function() linked("IO009 Door0 Trigger", "IO2High") And linked("IO008 Door0 Trigger", "IO2High")), String.Join(";", F.Devices(2).Seen))
        End Sub

        ' Two wrong PINs at reader 1, whose Event_Source is a reader of driver 1799: each sends its own 326 display file to that driver.
        <Fact>
        Public Sub DisplayMessagesToAnotherDriverAreEachKept()
            Assert.True(Online(2) AndAlso AxisServiceTests.WaitFor(Function() Seen(1, "stream /axis-media/media.amp?video=0&audio=0&event=on")))
            Dim commands = Path.Combine(F.WorkDir, "Drivers", "1799", "Commands")
            Directory.CreateDirectory(commands)
            AxisServiceTests.Sql("INSERT INTO devices (address, Event_Source) VALUES ('1701.2.0.R1', '1799.4.0.R1')")
            For i = 1 To 2
                F.Devices(1).Emit(AxisDeviceStandIn.Notification("tns1:AccessControl/Denied/Authentication/InvalidPIN", "<tt:SimpleItem Name=""AccessPointToken"" Value=""AccessPoint1""/>", ""))
            Next
            Assert.True(AxisServiceTests.WaitFor(Function() Directory.GetFiles(commands).Count(Function(c) File.ReadAllText(c).StartsWith("326 4 0 ")) = 2, 15),
                String.Join(";", Directory.GetFiles(commands)))
        End Sub

        ' With the card download limit reached, the file queued behind a card file of an A1001 still runs: the door is unlocked.
        <Fact>
        Public Sub FileBehindACardFileRunsWhileTheCardLimitHolds()
            Assert.True(Online(3))
            Dim held = AxisInterface.AxisManager.CurrentSimultaneousPersonnelDownload
            AxisInterface.AxisManager.CurrentSimultaneousPersonnelDownload = AxisInterface.AxisManager.MaxSimulatenousPersonnelDownload
            Drop("cards.003", "308 3 0 5")
            Thread.Sleep(1500)
            Drop("unlock.003", "311 3 0")
            Dim unlocked = AxisServiceTests.WaitFor(Function() Seen(2, "soap AccessDoor"), 15)
            AxisInterface.AxisManager.CurrentSimultaneousPersonnelDownload = held
            Assert.True(unlocked, String.Join(";", F.Devices(2).Seen))
        End Sub

        ' Holidays of region 1717 (controller 3) on a time schedule without holiday kinds: one of 3 days, one saved without a
        ' duration (a single day), then one more; the driver's log lists the days of each that go to the device.
        <Fact>
        Public Sub HolidayWithoutDurationIsOneDay()
            AxisServiceTests.Sql("INSERT INTO regions (address, region_id) VALUES ('1701.3', 1717); INSERT INTO timeschedules (region_id, timeschedule_id, `interval`, begin_time, end_time, holiday) VALUES (1717, 1, 1, 800, 1700, 0);" &
                "INSERT INTO holidays (region_id, holiday_id, holiday_date, holiday_duration, holiday_type) VALUES (1717, 1, '2030-01-01', 2, 1), (1717, 2, '2030-02-01', NULL, 1), (1717, 3, '2030-03-01', 0, 1)")
            Dim log = Path.Combine(F.WorkDir, "Drivers", "26000-1701.log")
            Directory.CreateDirectory(Path.GetDirectoryName(log))
            AntipassbackControl.Debug_Mode = 1
            AntipassbackControl.Process_Holidays(New String(8) {}, "3")
            AntipassbackControl.Debug_Mode = 0
            Dim days = File.ReadAllLines(log).Where(Function(l) l.Contains("Holiday Added for TS 1 ")).Select(Function(l) Text.RegularExpressions.Regex.Match(l, "TS 1 +(\S+)").Groups(1).Value).ToList()
            Assert.Equal({"1/1/2030", "1/2/2030", "1/3/2030", "2/1/2030", "3/1/2030"}, days)
        End Sub
    End Class
End Namespace
