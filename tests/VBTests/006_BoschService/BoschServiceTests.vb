Imports System.IO
Imports System.Threading
Imports Bosch_Service
Imports BoschPanelStandIn
Imports DalteDor
Imports Xunit

Namespace BoschService006
    ''' <summary>
    ''' The service's start (Start_Main: database settings, the panel manager and its event timer) against the
    ''' panel stand-in, as driver 1106 with controller 1 (rows seeded here), files under a temporary RemotePath.
    ''' </summary>
    Public Class BoschServiceTests
        Private Shared ReadOnly Started As New Lazy(Of PanelStandIn)(AddressOf StartService)
        ''' <summary>
        ''' Root is set only inside StartService, so EventFiles can use it only after Started.Value
        ''' has been read.
        ''' </summary>
        Private Shared Root As String

        Private Shared Function StartService() As PanelStandIn
            ' The "N" format gives 32 hex digits with no dashes, so each run gets a new folder and
            ' event files from earlier runs never reach EventFiles.
            Root = Path.Combine(Path.GetTempPath(), "bosch006-" & Guid.NewGuid().ToString("N"))
            ' The paths and driver number are set before Start_Main is called, so whatever
            ' Start_Main does with them uses the test's temporary tree and driver 1106.
            m_cnr.RemotePath = Root
            m_cnr.Driver_ID = 1106
            m_cnr.LocalPath = Root & "\Drivers\1106"
            For Each d In New String() {"\Events", "\Drivers\1106\Commands", "\Drivers\1106\CBuffer", "\Drivers\1106\Status", "\Drivers\1106\Events"}
                ' The paths are built with backslashes, as the service builds them, and turned
                ' into forward slashes only here. On a Unix file system a backslash is an ordinary
                ' file-name character, so without the Replace this would create one oddly named
                ' folder.
                Directory.CreateDirectory((Root & d).Replace("\", "/"))
            Next
            ' The arrays get slots 0..254 before Start_Main runs, so controller index 1 here and
            ' index 2 in a later fact can be addressed.
            ReDim m_cnr.Controller(254)
            ReDim m_cnr.Write_Status(254)
            ReDim m_cnr.PollDriver(254)
            m_cnr.Start_Main()
            ' The library is pointed at the same Root and LocalPath as the service, so the files
            ' it writes and EventFiles reads sit in one tree.
            OS.IS2_Lib.RemotePath = Root
            OS.IS2_Lib.LocalPath = m_cnr.LocalPath
            m_cnr.Set_ConneX(1)
            ' Rows of driver 1106 left by an earlier run are removed first, so the inserts below
            ' don't clash and area 3 starts with the description 'old'.
            m_cnr.DB_Hardware.Execute("DELETE FROM controllers WHERE driver_id = 1106")
            m_cnr.DB_Hardware.Execute("DELETE FROM controller_commands WHERE address LIKE '1106.%'")
            m_cnr.DB_Hardware.Execute("DELETE FROM secured_areas WHERE address = '1106.1'")
            ' cstatus starts at 0, so the first fact can watch the service change it to 1.
            m_cnr.DB_Hardware.Execute("INSERT INTO controllers (address, driver_id, controller_address, poll, EC_1_Name, cstatus) VALUES ('1106.1', 1106, 1, 1, '127.0.0.1', 0)")
            m_cnr.DB_Hardware.Execute("INSERT INTO secured_areas (address, id, description) VALUES ('1106.1', 3, 'old')")
            Dim panel As New PanelStandIn(0, "Bosch_Auto")
            panel.Start()
            BoschManager.Instance.AddController(1, "127.0.0.1", panel.Port, "Bosch_Auto")
            ' The startup waits up to 30 s for controller 1 to reach status 1 but ignores the
            ' result, so a panel that never connects fails at the first fact's Assert.Equal.
            WaitFor(Function() m_cnr.Controller(1).Status = 1)
            Return panel
        End Function

        ''' <summary>
        ''' WaitFor polls every 200 ms, about 150 times for the default 30 s, and checks cond once
        ''' more after the deadline, so a condition that turns true at the last moment still counts.
        ''' </summary>
        Private Shared Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
            Dim endAt As DateTime = DateTime.Now.AddSeconds(seconds)
            While DateTime.Now < endAt
                If cond() Then Return True
                Thread.Sleep(200)
            End While
            Return cond()
        End Function

        Private Shared Function Scalar(ByVal sql As String) As String
            Dim rs As New ADODB.Recordset
            rs.ActiveConnection = m_cnr.DB_Hardware
            rs.Open(sql)
            ' An empty result set gives "", and the & with "" turns any field value into text, so
            ' a NULL field also reads as "".
            Scalar = If(rs.EOF, "", "" & rs.Fields(0).Value)
            rs.Close()
        End Function

        ''' <summary>The IS2000 event and alarm files the service wrote, decoded.</summary>
        Private Shared Function EventFiles() As List(Of String)
            Dim result As New List(Of String)
            For Each f In Directory.GetFiles(Path.Combine(Root, "Events"))
                Dim t As String = File.ReadAllText(f)
                ' Each entry is the file's extension, a space, then the decoded text, so callers
                ' tell event files (".evn") from alarm files (".aln") with StartsWith.
                result.Add(Path.GetExtension(f) & " " & OS.IS2_Lib.xKeyShow(t, "IMY"))
            Next
            Return result
        End Function

        <Fact>
        Public Sub PanelComesOnlineAsControllerStatusAndEvent()
            Dim panel = Started.Value
            Assert.Equal(1, m_cnr.Controller(1).Status)
            Assert.True(WaitFor(Function() Scalar("select cstatus from controllers where address = '1106.1'") = "1"))
            Assert.True(WaitFor(Function() EventFiles().Any(Function(e) e.StartsWith(".evn") And e.Contains("'1106.1'") And e.Contains("'PO001'"))))
            ' Area, point and door status arrive after the capacities and land in the controller's status strings.
            Assert.True(WaitFor(Function() m_cnr.Controller(1).Areas_Status.StartsWith("11111111")))
        End Sub

        <Fact>
        Public Sub ControllerCommandsArmBypassAndSwitchOutputs()
            Dim panel = Started.Value
            m_cnr.DB_Hardware.Execute("INSERT INTO controller_commands (address, cmd) VALUES ('1106.1', '324 1 ExitArea 2'), ('1106.1', '330 1 bypass 5'), ('1106.1', '323 1 on 4')")
            m_cnr.Exec_dbCMDs()
            Assert.Equal("0", Scalar("select count(*) from controller_commands where address like '1106.%'"))
            Assert.True(WaitFor(Function() panel.AreaStatus(3) = CByte(DalteDor.Enums.BoschAreaMode.ExitArea)))
            Assert.True(WaitFor(Function() panel.Bypassed.Contains(5US)))
            Assert.True(WaitFor(Function() panel.OutputOn(4)))
            ' The panel logs the arming; its raw event comes back as an IS2000 event of the controller.
            Assert.True(WaitFor(Function() EventFiles().Any(Function(e) e.Contains("'BH054'") And e.Contains("Area=3"))))
        End Sub

        <Fact>
        Public Sub PanelAlarmBecomesEventAndAlarmOfThePoint()
            Dim panel = Started.Value
            panel.LogEvent(20, 0, 6, 0, 0)
            ' The event code 20 logged on the panel comes back as 'BH020' on point '1106.1.2.I7',
            ' in an alarm file here and in an event file on the next line.
            Assert.True(WaitFor(Function() EventFiles().Any(Function(e) e.StartsWith(".aln") And e.Contains("'1106.1.2.I7'") And e.Contains("'BH020'"))))
            Assert.True(EventFiles().Any(Function(e) e.StartsWith(".evn") And e.Contains("'1106.1.2.I7'")))
        End Sub

        <Fact>
        Public Sub CommandFileReadsAreaTextsIntoTheDatabase()
            Dim panel = Started.Value
            panel.Texts("A3") = "Lobby"
            ' The command file is written into the driver's Commands folder, and Exec_CMDs reads
            ' it on the next line.
            File.WriteAllText((m_cnr.LocalPath & "\Commands\t.cm0").Replace("\", "/"), "409 1" & vbCrLf)
            m_cnr.Exec_CMDs()
            Assert.True(WaitFor(Function() Scalar("select description from secured_areas where address = '1106.1' and id = 3") = "Lobby"))
        End Sub

        <Fact>
        Public Sub HighOutputEventOfAD7412PanelGoesToTheControllerOutputGroup()
            Dim panel = Started.Value
            Dim old = m_cnr.Controller(1).PanelType
            ' PanelType is changed only for this call and restored in Finally, because every fact
            ' shares controller 1.
            m_cnr.Controller(1).PanelType = DalteDor.Enums.BoschPanelType.D7412GV4
            Try
                ' p1 (5) is an event field, not the controller number; output 260 is ".0.O9" on this panel type.
                Dim adr As String = "1106.1", pt As String = ""
                ' adr goes in as the controller address and is rewritten in place to the address
                ' of the output.
                m_cnr.Translate_Event_New(adr, pt, "BH040", "", "0", "5", "", "260")
                Assert.Equal("1106.1.0.O9", adr)
            Finally
                m_cnr.Controller(1).PanelType = old
            End Try
        End Sub

        <Fact>
        Public Sub PanelRowWithItsOwnPortAndPasscodeComesOnline()
            Dim panel = Started.Value
            Dim other As New PanelStandIn(0, "Panel_2")
            other.Start()
            Try
                m_cnr.DB_Hardware.Execute("INSERT INTO controllers (address, driver_id, controller_address, poll, EC_1_Name, baud_rate, password, cstatus) VALUES ('1106.2', 1106, 2, 1, '127.0.0.1', " & other.Port & ", 'Panel_2', 0)")
                m_cnr.i_Init("1106.2")
                Assert.True(WaitFor(Function() m_cnr.Controller(2).Status = 1))
            Finally
                BoschManager.Instance.RemoveController(2)
                other.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub CommandFileForAnOfflineControllerIsKeptInTheBuffer()
            Dim panel = Started.Value
            ' Controller 9 is never seeded or added, so the file names a controller that is not
            ' online.
            File.WriteAllText((m_cnr.LocalPath & "\Commands\cmd_D.009").Replace("\", "/"), "325 9 2" & vbCrLf)
            m_cnr.Exec_CMDs()
            Assert.True(File.Exists((m_cnr.LocalPath & "\CBuffer\cmd_D.009").Replace("\", "/")))
        End Sub
    End Class
End Namespace
