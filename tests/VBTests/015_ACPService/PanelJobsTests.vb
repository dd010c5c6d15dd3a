Imports Xunit
Imports ACP_Service

Namespace ACPService015
    ' The service's panel jobs against the pull-SDK stand-in (stubs/plcommpro), behind the licence check:
    ' the controller slot is set up as START_UP does, and the jobs are called as Process_Q and Main_Process call them.
    Public Class PanelJobsTests
        Friend Shared ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "plc015-" & Guid.NewGuid().ToString("N"))
        Friend Const Ip As String = "127.0.0.151"

        Friend Shared Function Panel() As Integer
            Environment.SetEnvironmentVariable("PLCOMMPRO_DIR", Dir)
            ReDim m_cnr.Controller(511) : ReDim m_cnr.Write_Status(511) : ReDim m_cnr.hAdr(512)
            m_cnr.Controller(1).IP = Ip
            m_cnr.Controller(1).Model = "inBIO460"
            ReDim m_cnr.Controller(1).Doors(5) : ReDim m_cnr.Controller(1).Sensors(5) : ReDim m_cnr.Controller(1).Inputs(5) : ReDim m_cnr.Controller(1).InOut(5)
            m_cnr.Controller(1).CommandBuffer = New List(Of String)
            ' The handle as Connect_Controller opens it for a TCP panel (its DB lookups left out).
            m_cnr.hAdr(1) = ZK.Connect("protocol=TCP,ipaddress=" & Ip & ",port=4370,timeout=2000,passwd=")
            Return 1
        End Function

        ' A command file of one line in driver 1500's Commands folder, run as Main_Process runs Exec_CMDs and Process_Q.
        Friend Shared Sub RunCommandFile(ca As Integer, name As String, line As String)
            IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "data", "Drivers", "1500", "Commands"))
            IO.File.WriteAllText(IO.Path.Combine(Dir, "data", "Drivers", "1500", "Commands", name), line & vbCrLf)
            m_cnr.Exec_CMDs()
            For i = 1 To 10
                If m_cnr.Controller(ca).CommandBuffer.Count = 0 Then Exit For
                m_cnr.Process_Q(ca)
            Next
        End Sub

        ' As START_UP sets them: settings and DB (Start_Main, Set_ConneX), driver 1500, its folders (here under Dir).
        Friend Shared Function Logged() As Func(Of List(Of String))
            m_cnr.Start_Main() : m_cnr.Set_ConneX(1)
            m_cnr.Driver_ID = 1500
            m_cnr.RemotePath = IO.Path.Combine(Dir, "data")
            m_cnr.LocalPath = m_cnr.RemotePath & "\Drivers\1500"
            IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "data", "Events"))
            IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "data", "Drivers", "1500", "Events"))
            Return Function()
                       m_cnr.Process_Evt_Files()
                       Return IO.Directory.GetFiles(IO.Path.Combine(Dir, "data", "Events"), "1500_*.evn").Select(Function(f) CStr(OS.IS2_Lib.xKeyShow(IO.File.ReadAllText(f), "IMY"))).ToList()
                   End Function
        End Function

        ' A card line of the panel's real-time log becomes an IS2000 event (RO001 at the door's reader).
        <Fact>
        Public Sub RealtimeCardLineBecomesEvent()
            Dim ca = Panel(), events = Logged()
            IO.File.WriteAllText(IO.Path.Combine(Dir, Ip, "rtlog.txt"), "2024-05-06 07:08:09,4711,4711,1,0,0,1" & vbCrLf)
            m_cnr.RTLog(ca)
            Assert.Contains(events(), Function(l) l.Contains("'1500.1.1.R1'") And l.Contains("'RO001'"))
        End Sub

        ' Middleware mode: a panel's push on port 8089 reaches the service's event handler and becomes an event.
        <Fact>
        Public Sub MiddlewarePushBecomesEvent()
            Dim ca = Panel(), events = Logged()
            m_cnr.Middleware_Flag = 1
            m_cnr.Start_Middleware()
            ZKInterface.ZKManager.Instance.AddController(Ip, 4370, ca, "SN1500")
            Using w As New Net.WebClient()
                Assert.Equal("OK", w.UploadString("http://127.0.0.1:8089/push?SN=SN1500", "2024-05-06 07:08:10,4712,4712,2,0,0,1" & vbCrLf))
            End Using
            Dim t = Date.Now.AddSeconds(10)
            While Not events().Any(Function(l) l.Contains("'1500.1.1.R2'")) And Date.Now < t
                Threading.Thread.Sleep(200)
            End While
            m_cnr.Middleware_Flag = 0
            Assert.Contains(events(), Function(l) l.Contains("'1500.1.1.R2'") And l.Contains("'RO001'"))
        End Sub

        <Fact>
        Public Sub UserDownloadReachesThePanel()
            Dim ca = Panel()
            Assert.NotEqual(IntPtr.Zero, m_cnr.hAdr(ca))
            m_cnr.Write_Single_User(ca, "CardNo=4711" & vbTab & "Pin=4711" & vbTab & "Password=" & vbTab & "Group=0" & vbTab & "StartTime=20100101" & vbTab & "EndTime=20100101",
                                    "Pin=4711" & vbTab & "AuthorizeTimezoneId=2" & vbTab & "AuthorizeDoorId=15", 1)
            Assert.Contains("CardNo=4711", IO.File.ReadAllText(IO.Path.Combine(Dir, Ip, "user.txt")))
            Assert.Contains("Pin=4711" & vbTab & "AuthorizeTimezoneId=2", IO.File.ReadAllText(IO.Path.Combine(Dir, Ip, "userauthorize.txt")))
            m_cnr.Get_NumUsers(ca)
            Assert.Equal(1.0, m_cnr.Controller(ca).Num_Users)
        End Sub

        <Fact>
        Public Sub RealtimeStateLinesSetDoorAndContact()
            Dim ca = Panel()
            IO.File.WriteAllText(IO.Path.Combine(Dir, Ip, "rtlog.txt"), "x,2,door unlocked" & vbCrLf & "x,3,door contact open" & vbCrLf)
            m_cnr.RTLog(ca)
            Assert.Equal(1, m_cnr.Controller(ca).Doors(2))
            Assert.Equal(1, m_cnr.Controller(ca).Sensors(3))
        End Sub

        ' Main_Process starts an offline panel (polled before) again only once it has been offline for 6 minutes.
        <Fact>
        Public Sub OfflinePanelIsStartedAgainAfterSixMinutes()
            Dim ca = Panel()
            Logged()
            For i = 0 To 511 : m_cnr.Controller(i).CommandBuffer = New List(Of String) : Next
            m_cnr.Controller(ca).Status = 1 : m_cnr.Controller(ca).Polly = 3
            m_cnr.Go_Offline(ca)
            m_cnr.Debug_Mode = 1 : m_cnr.Speed_Delay = 20
            Dim log = IO.Path.Combine(Dir, "data", "Drivers", "23000-1500.log")
            Dim started = Function() IO.File.Exists(log) AndAlso IO.File.ReadAllText(log).Contains("I_Init Function Started")
            Dim t As New Threading.Thread(AddressOf m_cnr.Main_Process) With {.IsBackground = True}
            t.Start()
            Try
                Threading.Thread.Sleep(3000)
                Assert.False(started(), "started again at once")
                m_cnr.Controller(ca).Off_Time = Now.AddMinutes(-7).ToOADate()
                Dim until = Date.Now.AddSeconds(5)
                While Not started() And Date.Now < until
                    Threading.Thread.Sleep(100)
                End While
                Assert.True(started(), "not started again")
            Finally
                m_cnr.Shutdown_Flag = True : t.Join() : m_cnr.Shutdown_Flag = False : m_cnr.Debug_Mode = 0
                CType(GetType(m_cnr).GetField("_commandTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Timer).Dispose()
            End Try
        End Sub
    End Class
End Namespace
