Imports System.IO
Imports System.Threading
Imports MySqlConnector
Imports Xunit
Imports GenericVideoDriver

Namespace GenericVideoDriver011

    ''' <summary>Runs 011's main loop in-process, behind its licence check, for driver 3304 against video server stand-ins on 127.0.0.1.</summary>
    Public Class VideoDriverFixture
        Implements IDisposable

        ''' <summary>
        ''' A fresh temp folder for each fixture instance (the "N" format gives the GUID as plain
        ''' hex digits). Later it becomes both RemotePath and LocalPath, so every file the driver
        ''' writes lands here, where the tests read it back.
        ''' </summary>
        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "gvd011-" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            ' Rows of driver 3304 left by an earlier run are deleted before the two controllers
            ' are inserted. EC_1_Name holds the server host and baud_rate its port. The ports
            ' 47312 and 47313 are the ones the first two tests open their VideoServer.Server on.
            ' All of this runs before the loop thread is started.
            Sql("delete from controllers where driver_id=3304; delete from sub_controllers where address like '3304.%'; " &
                "delete from devices where address like '3304.%'; delete from controller_commands where address like '3304.%'; " &
                "insert into controllers (address,driver_id,controller_address,poll,controller_type,EC_1_Name,baud_rate,ec_1_physical_address,password) values " &
                "('3304.1',3304,1,1,30308,'127.0.0.1',47312,'admin','pw'), ('3304.2',3304,2,1,30301,'127.0.0.1',47313,'admin','pw')")
            ' These are the folders the tests use. Logged reads Events, and the command-file test
            ' drops p.cm0 into Commands.
            For Each d In {"Events", "Status", "Commands", "CBuffer"}
                Directory.CreateDirectory(Path.Combine(Folder, d))
            Next
            DriverState.Start_Main()
            DriverState.Set_ConneX(1)
            ' The ID and paths are assigned after Start_Main and before the thread starts, so
            ' Main_Process runs as driver 3304 against the temp folder.
            DriverState.Driver_ID = 3304 : DriverState.RemotePath = Folder : DriverState.LocalPath = Folder
            SystemHelper.IS2_Lib.RemotePath = Folder
            ' ReDim x(254) gives indices 0 to 254. These are indexed by controller number: the
            ' stand-alone test reads PollDriver(5) and Controller(5) for controller 3304.5.
            ReDim DriverState.Controller(254) : ReDim DriverState.Write_Status(254) : ReDim DriverState.PollDriver(254) : ReDim DriverState.ava_ram(254)
            SystemHelper.Features.CctvLevel = 1   ' the state after a passed licence check
            ' This subscription links GeneralVideoManager's EventAvailable to
            ' DriverState.HandleVideoEvent. It is made before the loop starts so that events a
            ' test raises with server.AddEvent reach the driver.
            AddHandler ISVideoInterface.GeneralVideoManager.Instance.EventAvailable, AddressOf DriverState.HandleVideoEvent
            ' The thread is a background thread, so it cannot keep the test process alive; Dispose
            ' only raises Shutdown_Flag and does not join it.
            Dim t As New Thread(AddressOf DriverState.Main_Process) With {.IsBackground = True}
            t.Start()
        End Sub

        ''' <summary>
        ''' Each call opens its own connection. The constructor passes several semicolon-separated
        ''' statements in one text.
        ''' </summary>
        Public Shared Sub Sql(text As String)
            Using c As New MySqlConnection("Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000"), cmd = c.CreateCommand()
                c.Open()
                cmd.CommandText = text
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Returns the first column of the first row as text. Concatenating with "" turns a missing
        ''' result (Nothing) into "" and a number into its digits, so callers compare counts such as
        ''' "2" as strings.
        ''' </summary>
        Public Shared Function Q(text As String) As String
            Using c As New MySqlConnection("Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000"), cmd = c.CreateCommand()
                c.Open()
                cmd.CommandText = text
                Return "" & cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The event inserts the driver handed on, as .evn files in RemotePath\Events (display lines: .dsp).</summary>
        Public Function Logged(Optional pattern As String = "*.evn") As List(Of String)
            ' Each matching file is read, trimmed and passed through xKeyShow with the key "IMY".
            ' The tests then search the resulting texts for quoted codes and addresses such as
            ' 'RO009'.
            Return Directory.GetFiles(Path.Combine(Folder, "Events"), pattern).Select(Function(f) CStr(SystemHelper.IS2_Lib.xKeyShow(File.ReadAllText(f).Trim(), "IMY"))).ToList()
        End Function

        ''' <summary>
        ''' Polls every 200 ms until the deadline, then checks once more, so a condition met during
        ''' the last sleep still counts. It returns False instead of throwing, so callers wrap it in
        ''' Assert.True.
        ''' </summary>
        Public Shared Function WaitFor(done As Func(Of Boolean), seconds As Integer) As Boolean
            Dim t = DateTime.Now.AddSeconds(seconds)
            While DateTime.Now < t
                If done() Then Return True
                Thread.Sleep(200)
            End While
            Return done()
        End Function

        ''' <summary>
        ''' Only the flag is set; the loop thread is expected to see it and stop by itself.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            DriverState.Shutdown_Flag = True
        End Sub
    End Class

    Public Class GenericVideoDriverTests
        Implements IClassFixture(Of VideoDriverFixture)
        ''' <summary>
        ''' xUnit builds one VideoDriverFixture for this class, so the driver thread and the 3304.1
        ''' and 3304.2 rows set up once serve every test below.
        ''' </summary>
        Private ReadOnly f As VideoDriverFixture

        Public Sub New(fixture As VideoDriverFixture)
            f = fixture
        End Sub

        <Fact>
        Public Sub PollRowAddsServerWhoseCamerasStateAndAccessEventsLand()
            ' Port 47312 is controller 3304.1's baud_rate. The two named cameras are expected to
            ' show up as sub-controllers described "Lobby" and "Dock".
            Dim server As New VideoServer.Server(47312, "Lobby", "Dock")
            ' The poll reaches the driver as a controller_commands row, with 1 as the controller
            ' address and 1 as poll on.
            VideoDriverFixture.Sql("insert into controller_commands (address,cmd) values ('3304.1','POLL 1 1')")
            ' Each camera is expected as a C1 device under its own sub-controller of 3304.1, with
            ' alarm_mm cam1 or cam2, hence a count of "2".
            Assert.True(VideoDriverFixture.WaitFor(Function() VideoDriverFixture.Q("select count(*) from devices where address like '3304.1.%.C1' and alarm_mm in ('cam1','cam2')") = "2", 20))
            Assert.Equal("Dock", VideoDriverFixture.Q("select s.description from sub_controllers s join devices d on d.sub_controller_address=s.address where d.alarm_mm='cam2' and s.controller_address='3304.1'"))
            Assert.True(VideoDriverFixture.WaitFor(Function() VideoDriverFixture.Q("select cstatus from controllers where address='3304.1'") = "1", 10))
            ' The access event is expected in the event files attributed to device 3304.1.0.D1.
            server.AddEvent("RO009", 0, "12345")
            Assert.True(VideoDriverFixture.WaitFor(Function() f.Logged().Any(Function(l) l.Contains("'RO009'") AndAlso l.Contains("'3304.1.0.D1'")), 15))
            ' Its log type 103 also gives it a display line.
            Assert.True(VideoDriverFixture.WaitFor(Function() f.Logged("*.dsp").Any(Function(l) l.Contains(vbTab & "3304.1.0.D1" & vbTab) AndAlso l.EndsWith(vbTab & "RO009")), 15))
            server.Stop()
        End Sub

        <Fact>
        Public Sub CommandFilePollBringsServerOnlineAndItsLossOffline()
            ' Controller 3304.2 (type 30301, port 47313) is polled through a command file in
            ' Commands, not a table row.
            Dim server As New VideoServer.Server(47313, "Gate")
            File.WriteAllText(Path.Combine(f.Folder, "Commands", "p.cm0"), "POLL 2 1" & vbCrLf)
            Assert.True(VideoDriverFixture.WaitFor(Function() VideoDriverFixture.Q("select cstatus from controllers where address='3304.2'") = "1", 15))
            ' Stopping the server has to flip cstatus back to 0 and log PO003 for the controller
            ' address.
            server.Stop()
            Assert.True(VideoDriverFixture.WaitFor(Function() VideoDriverFixture.Q("select cstatus from controllers where address='3304.2'") = "0", 15))
            Assert.True(VideoDriverFixture.WaitFor(Function() f.Logged().Any(Function(l) l.Contains("'PO003'") AndAlso l.Contains("'3304.2'")), 15))
        End Sub

        <Fact>
        Public Sub ReInitCodeRowBringsServerOnline()
            Dim server As New VideoServer.Server(47314, "Yard")
            ' A third controller is added while the loop is already running. The "9103 1 3" row,
            ' not POLL, is what must bring it online.
            VideoDriverFixture.Sql("insert into controllers (address,driver_id,controller_address,poll,controller_type,EC_1_Name,baud_rate,ec_1_physical_address,password) values ('3304.3',3304,3,1,30301,'127.0.0.1',47314,'admin','pw')")
            VideoDriverFixture.Sql("insert into controller_commands (address,cmd) values ('3304.3','9103 1 3')")
            Assert.True(VideoDriverFixture.WaitFor(Function() VideoDriverFixture.Q("select cstatus from controllers where address='3304.3'") = "1", 15))
            server.Stop()
        End Sub

        <Fact>
        Public Sub CardEventStoresLastUsed()
            ' The row is deleted first so a rerun can insert the same id. The card number 77001 is
            ' the one the server's RO001 event carries below.
            VideoDriverFixture.Sql("delete from personnel where id=930411; insert into personnel (id,first_name,last_name,card_number) values (930411,'Ann','Lee',77001)")
            Dim server As New VideoServer.Server(47315, "Side")
            VideoDriverFixture.Sql("insert into controllers (address,driver_id,controller_address,poll,controller_type,EC_1_Name,baud_rate,ec_1_physical_address,password) values ('3304.4',3304,4,1,30308,'127.0.0.1',47315,'admin','pw')")
            VideoDriverFixture.Sql("insert into controller_commands (address,cmd) values ('3304.4','POLL 4 1')")
            Assert.True(VideoDriverFixture.WaitFor(Function() VideoDriverFixture.Q("select cstatus from controllers where address='3304.4'") = "1", 15))
            server.AddEvent("RO001", 0, "77001")
            Assert.True(VideoDriverFixture.WaitFor(Function() VideoDriverFixture.Q("select count(*) from personnel where id=930411 and last_used is not null") = "1", 15))
            server.Stop()
        End Sub

        <Fact>
        Public Sub StandAloneInitTakesTheServerFromTheConfigFile()
            Dim server As New VideoServer.Server(47316, "Hall")
            Directory.CreateDirectory(Path.Combine(f.Folder, "Drivers"))
            ' The keys mirror the controller columns used in the database inserts, for controller
            ' 3304.5 on port 47316.
            File.WriteAllText(Path.Combine(f.Folder, "Drivers", "30304.ini"), "[Controller_3304.5]" & vbCrLf & "Poll=1" & vbCrLf & "Controller_Type=30301" & vbCrLf &
                "EC_1_Name=127.0.0.1" & vbCrLf & "Baud_Rate=47316" & vbCrLf & "EC_1_Physical_Address=admin" & vbCrLf & "Password=pw" & vbCrLf)
            ' StandAlone_Mode is shared state, so it is 1 only around i_Init. The Finally block
            ' puts it back to 0 even if i_Init throws.
            DriverState.StandAlone_Mode = 1
            Try
                DriverState.i_Init("3304.5")
            Finally
                DriverState.StandAlone_Mode = 0
            End Try
            Assert.Equal(1, CInt(DriverState.PollDriver(5)))
            Assert.Equal(30301, DriverState.Controller(5).Type)
            ' The server records each request it gets; GET /status shows the driver has started
            ' talking to it.
            Assert.True(VideoDriverFixture.WaitFor(Function() server.Requests.Contains("GET /status"), 15))
            server.Stop()
        End Sub

        <Fact>
        Public Sub InterCommandsSentBeforeTheServerReadsThemAreAllKept()
            ' Driver 199's Commands folder has to exist for Send_InterComm to write it.000 there.
            Directory.CreateDirectory(Path.Combine(f.Folder, "Drivers", "199", "Commands"))
            DriverCommands.Send_InterComm("I", "1", "2")
            DriverCommands.Send_InterComm("R", "3", "")
            ' Both calls end up as separate lines of the same it.000, so the second call adds to
            ' the file rather than replacing it.
            Assert.Equal({"IFFF1FFF2", "R0003"}, File.ReadAllLines(Path.Combine(f.Folder, "Drivers", "199", "Commands", "it.000")))
        End Sub

        ' Camera 3306.1.2 behind an interconnect (connection type 50, password "3307.0005", comm_channel 3): the 320 line goes
        ' to the Commands folder of the interconnect's driver 3307.
        <Fact>
        Public Sub InterconnectVideoCommandIsWrittenForTheInterconnectDriver()
            For Each d In {"hardware", "Drivers/3306/Commands", "Drivers/3307/Commands"} : Directory.CreateDirectory(Path.Combine(f.Folder, d)) : Next
            File.WriteAllText(Path.Combine(f.Folder, "hardware", "30399.dvr"), "[Protocol]" & vbCrLf & "1=AB" & vbCrLf)
            ' Rows from an earlier run are removed before the interconnect layout described above
            ' is inserted.
            VideoDriverFixture.Sql("delete from drivers where driver_id=3306; delete from controllers where address='3306.1'; delete from sub_controllers where address='3306.1.2'; " &
                "insert into drivers (driver_id,driver_type) values (3306,30399); insert into controllers (address,driver_id,connection_type,baud_rate,password) values ('3306.1',3306,50,9600,'3307.0005'); " &
                "insert into sub_controllers (address,comm_channel) values ('3306.1.2',3)")
            DriverCommands.send_vid_cmd(1, "3306.1.2.M0002", "3306.1.2.C0003", "")
            ' Nothing may go to 3306's own folder. Single also fails the test if 3307's folder
            ' holds more or fewer than one file.
            Assert.Empty(Directory.GetFiles(Path.Combine(f.Folder, "Drivers", "3306", "Commands")))
            Assert.Equal("320 0005 9600 0 1 41420", File.ReadAllText(Directory.GetFiles(Path.Combine(f.Folder, "Drivers", "3307", "Commands")).Single()).Trim())
        End Sub

        <Fact>
        Public Sub VeryLongConvertTakesTheWholePartOfANumberWithAFraction()
            Assert.Equal("FF", modConv.VeryLongConvert("255", 10, 16))
            ' "255" and "255.5" both give "FF", because the fraction is dropped.
            Assert.Equal("FF", modConv.VeryLongConvert("255.5", 10, 16))
        End Sub

        <Fact>
        Public Sub OracleDateRewriteLeavesATextWithASlash()
            ' SQL_Server is shared state, so its value is saved here and restored in Finally.
            ' Value 2 selects the date rewrite the assertion expects.
            Dim was As Short = DriverState.SQL_Server
            DriverState.SQL_Server = 2
            Try
                ' The call runs on a task with a 10-second wait, so a call that never returns
                ' fails the test instead of hanging the run.
                Dim t = System.Threading.Tasks.Task.Run(Function() CStr(SystemHelper.ConvertToAccessSql("update t set v = 'N/A' where w = '1/5/2020'")))
                Assert.True(t.Wait(10000), "ConvertToAccessSql did not return")
                ' '1/5/2020' becomes To_Date('01-05-2020','MM-DD-YYYY'), while the slash in 'N/A'
                ' is left alone.
                Assert.Contains("v = 'N/A' where w = To_Date('01-05-2020','MM-DD-YYYY')", t.Result)
            Finally
                DriverState.SQL_Server = was
            End Try
        End Sub
    End Class
End Namespace
