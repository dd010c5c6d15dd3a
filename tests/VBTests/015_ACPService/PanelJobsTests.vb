Imports Xunit
Imports ACP_Service

Namespace ACPService015
    ' The service's panel jobs against the pull-SDK stand-in (stubs/plcommpro), behind the licence check:
    ' the controller slot is set up as START_UP does, and the jobs are called as Process_Q and Main_Process call them.
    Public Class PanelJobsTests
        Private Shared ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "plc015-" & Guid.NewGuid().ToString("N"))
        Private Const Ip As String = "127.0.0.151"

        Private Shared Function Panel() As Integer
            Environment.SetEnvironmentVariable("PLCOMMPRO_DIR", Dir)
            ReDim m_cnr.Controller(511) : ReDim m_cnr.Write_Status(511) : ReDim m_cnr.hAdr(512)
            m_cnr.Controller(1).IP = Ip
            m_cnr.Controller(1).Model = "inBIO460"
            ReDim m_cnr.Controller(1).Doors(5) : ReDim m_cnr.Controller(1).Sensors(5) : ReDim m_cnr.Controller(1).Inputs(5)
            m_cnr.Controller(1).CommandBuffer = New List(Of String)
            ' The handle as Connect_Controller opens it for a TCP panel (its DB lookups left out).
            m_cnr.hAdr(1) = ZK.Connect("protocol=TCP,ipaddress=" & Ip & ",port=4370,timeout=2000,passwd=")
            Return 1
        End Function

        <Fact>
        Public Sub UserDownloadReachesThePanel()
            Dim ca = Panel()
            Assert.NotEqual(IntPtr.Zero, m_cnr.hAdr(ca))
            m_cnr.Write_Single_User(ca, "CardNo=4711" & vbTab & "Pin=4711" & vbTab & "Password=" & vbTab & "Group=0" & vbTab & "StartTime=20100101" & vbTab & "EndTime=20100101",
                                    m_cnr.Add_UserAuth(0, ca, 2, "4711"), 1)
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
    End Class
End Namespace
