Imports System.IO
Imports System.Threading
Imports AxisDevice
Imports MySqlConnector
Imports Xunit
Imports Axis_Service

Namespace AxisService017
    ''' <summary>017 jobs against the A1001 stand-in, begun behind the licence check: the service's own start
    ''' (Start_Main, the connections, i_Init) without START_UP's Main_Process, whose Process2 stops an unlicensed driver.</summary>
    Public Class AxisServiceTests
        Private Shared ReadOnly Device As New AxisDeviceStandIn(18217, "root", "pass17")
        Private Shared ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "axis017-" & Guid.NewGuid().ToString("N"))
        Private Shared _started As Boolean

        Friend Shared Sub Sql(text As String)
            Using c As New MySqlConnection("Server=localhost;Database=IS2000;User ID=is2000;Password=is2000"), cmd = c.CreateCommand()
                c.Open()
                cmd.CommandText = text
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Shared Function WaitFor(done As Func(Of Boolean), Optional seconds As Integer = 40) As Boolean
            Dim until As Date = Now.AddSeconds(seconds)
            Do Until Now > until
                If done() Then Return True
                Thread.Sleep(200)
            Loop
            Return False
        End Function

        Private Shared Function Seen(what As String) As Boolean
            SyncLock Device.Seen
                Return Device.Seen.Any(Function(s) s.StartsWith(what))
            End SyncLock
        End Function

        Private Shared Function Logged() As List(Of String)
            Return Directory.GetFiles(Path.Combine(WorkDir, "Events"), "*.evn").Select(Function(p) CStr(SystemUtilities.IS2_Lib.xKeyShow(File.ReadAllText(p), "IMY"))).ToList()
        End Function

        Private Shared Sub StartDriver()
            If _started Then Return
            _started = True
            Sql("DELETE FROM drivers WHERE driver_id = 1700; DELETE FROM controllers WHERE driver_id = 1700; DELETE FROM controller_commands WHERE address LIKE '1700.%';" &
                "INSERT INTO drivers (driver_id, computer_name, driver_type) VALUES (1700, 'AXIS017', 26000);" &
                "INSERT INTO controllers (address, driver_id, controller_address, poll, controller_type, EC_1_Name, baud_rate, password, site, gmt_offset, daylight_saving) VALUES ('1700.1', 1700, 1, 1, 26000, '127.0.0.1', 18217, 'pass17', 0, 3, 0);" &
                "INSERT IGNORE INTO event_descriptions (event_id, description, log_type) VALUES ('PO001', 'Controller Online', 103), ('IO002', 'Input Active', 103)")
            For Each d In {"Events", "Commands", "CBuffer", "Status", "Data"}
                Directory.CreateDirectory(Path.Combine(WorkDir, d))
            Next
            Device.Start()
            ' The device logged a forced door while the service was stopped.
            Device.Log("{""KeyValues"":[{""Key"":""topic0"",""Value"":""Door""},{""Key"":""topic1"",""Value"":""State""},{""Key"":""topic2"",""Value"":""DoorAlarm""}," &
                "{""Key"":""DoorToken"",""Value"":""Door1""},{""Key"":""State"",""Value"":""DoorForcedOpen""}]}")
            AntipassbackControl.Start_Main()   ' the service's own 30 s wait, then AxisManager starts
            AntipassbackControl.Set_ConneX(1)
            AntipassbackControl.Driver_ID = 1700 : AntipassbackControl.LocalPath = WorkDir : AntipassbackControl.RemotePath = WorkDir
            SystemUtilities.IS2_Lib.RemotePath = WorkDir   ' where the library drops the events it logs (.evn)
            ReDim AntipassbackControl.Controller(254) : ReDim AntipassbackControl.Write_Status(254) : ReDim AntipassbackControl.PollDriver(254)
            ReDim AntipassbackControl.Controller(1).FirstMan(5) : ReDim AntipassbackControl.Controller(1).DoorVerify(5)
            AntipassbackControl.i_Init("I")
            Assert.True(WaitFor(Function() AntipassbackControl.Controller(1).Status = 1), String.Join(";", Device.Seen))
        End Sub

        ' A user file (304 line: card 17001, PIN 1234, access level 1) goes to the A1001 as SOAP, and a
        ' controller_commands row "311 1 0" unlocks door 0 momentarily (AccessDoor); the device's count of credentials comes back.
        <Fact>
        Public Sub UserFileAndUnlockCommandReachTheController()
            StartDriver()
            Dim f(122) As String
            For i = 0 To 122 : f(i) = "0" : Next
            f(0) = "304" : f(2) = "1" : f(3) = "1" : f(4) = "17001" : f(6) = "1234" : f(7) = "1" : f(119) = "Ada" : f(120) = "Axis"
            File.WriteAllText(Path.Combine(WorkDir, "Commands", "users.001"), String.Join(" ", f) & vbCrLf)
            AntipassbackControl.Exec_CMDs("users.001")
            Sql("INSERT INTO controller_commands (address, cmd) VALUES ('1700.1', '311 1 0')")
            AntipassbackControl.Exec_dbCMDs()
            Assert.True(WaitFor(Function() Seen("soap SetCredential") AndAlso Seen("soap AccessDoor")), String.Join(";", Device.Seen))
            ' The download completes: the device's credential count comes back (SE100) as the controller's loaded cards.
            Assert.True(WaitFor(Function() AntipassbackControl.Controller(1).Num_Users = "1", 15), String.Join(";", Device.Seen))
        End Sub

        ' The controller's online event and an IO line on the device's event stream become IS2000 events.
        <Fact>
        Public Sub StreamEventsBecomeIS2000Events()
            StartDriver()
            Assert.True(WaitFor(Function() Seen("stream ")))
            Device.Emit(AxisDeviceStandIn.Notification("tns1:Device/tnsaxis:IO/Port",
                "<tt:SimpleItem Name=""port"" Value=""0""/>", "<tt:SimpleItem Name=""state"" Value=""1""/>"))
            Assert.True(WaitFor(Function() Logged().Any(Function(l) l.Contains("1700.1.0.P1") And l.Contains("IO002")), 15), String.Join(vbLf, Logged()))
            Assert.Contains(Logged(), Function(l) l.Contains("1700.1") And l.Contains("PO001"))
            ' Logging an event leaves no error number behind, which would stop the command loops of another thread.
            AntipassbackControl.gbl_errnum = 0
            AntipassbackControl.F_logevent("0", "1700.1", "PO001", "")
            Assert.Equal(0, AntipassbackControl.gbl_errnum)
        End Sub

        ' At its start the driver fetches what the device logged meanwhile (SOAP FetchEvents): the forced door arrives as IO009.
        <Fact>
        Public Sub EventLoggedWhileStoppedArrivesAtStart()
            StartDriver()
            Assert.True(WaitFor(Function() Logged().Any(Function(l) l.Contains("1700.1.0.D1") And l.Contains("IO009")), 15), String.Join(vbLf, Logged()) & String.Join(";", Device.Seen))
        End Sub
    End Class
End Namespace
