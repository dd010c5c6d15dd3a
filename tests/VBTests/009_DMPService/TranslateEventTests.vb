Imports DMP_Service
Imports Xunit

Namespace DMPService009
    Public Class TranslateEventTests
        ''' <summary>
        ''' Panel events name the input, output or area by number; the driver turns them into device
        ''' addresses under the controller.
        ''' </summary>
        <Fact>
        Public Sub EventAddressesPointAtTheDevice()
            Dim pt As String = ""
            Dim adr As String = "1700.1"
            DMP_Service.m_cnr.Translate_Event_New(adr, pt, "II001", "", "0", "7", "", "")
            Assert.Equal("1700.1.0.I7", adr)
            adr = "1700.1"
            DMP_Service.m_cnr.Translate_Event_New(adr, pt, "OO002", "", "0", "3", "", "")
            Assert.Equal("1700.1.1.O3", adr)
        End Sub

        ''' <summary>
        ''' A tripped zone on the panel stand-in comes through DMPManager and the service's event
        ''' handler as IO002 on its input: the controller's input status and an event file.
        ''' </summary>
        <Fact>
        Public Sub ZoneTrippedOnThePanel_IsLoggedAsInputOn()
            Dim panel As New DMPPanelStandIn.Panel(0, "pw")
            panel.Start()
            Started()
            ReDim m_cnr.Controller(254)
            Dim since As Date = Date.Now.AddSeconds(-1)
            ' The controller's region goes into the events row.
            m_cnr.DB_Hardware.Execute("DELETE FROM regions WHERE address = '1709.9'")
            m_cnr.DB_Hardware.Execute("INSERT INTO regions (address, region_id) VALUES ('1709.9', 5)")
            DMPInterface.DMPManager.Instance.AddController(9, "127.0.0.1", panel.Port, "9", "pw")
            Try
                Assert.True(WaitFor(Function() m_cnr.Controller(9).Status = 1))
                panel.Send("*Z005,S")
                Assert.True(WaitFor(Function() Mid(m_cnr.Controller(9).Input_Status, 5, 1) = "S"))
                ' The event file for the IS2000 event loader: the events row it inserts.
                Assert.True(WaitFor(Function() IO.Directory.GetFiles(m_cnr.RemotePath.Replace("\", "/") & "/Events", "*.evn").Any(Function(f) IO.File.GetLastWriteTime(f) >= since AndAlso
                    OS.IS2_Lib.xKeyShow(IO.File.ReadAllText(f), "IMY").Contains("'1709.9.0.I5'") AndAlso OS.IS2_Lib.xKeyShow(IO.File.ReadAllText(f), "IMY").Contains("'IO002'") AndAlso
                    OS.IS2_Lib.xKeyShow(IO.File.ReadAllText(f), "IMY").Contains("VALUES (5,"))))
            Finally
                DMPInterface.DMPManager.Instance.RemoveController(9)
                m_cnr.DB_Hardware.Execute("DELETE FROM regions WHERE address = '1709.9'")
                panel.Stop()
            End Try
        End Sub

        ''' <summary>
        ''' With the database connection down, a panel event that has a trigger row still returns
        ''' from I_logevent: the trigger loop and the time-schedule check end on the failed query.
        ''' </summary>
        <Fact>
        Public Sub EventWithATriggerReturnsWhenTheDatabaseIsDown()
            Started()
            m_cnr.StandAlone_Mode = 0
            m_cnr.DB_Hardware.Execute("DELETE FROM triggers WHERE controller_address = '1709.9'")
            m_cnr.DB_Hardware.Execute("INSERT INTO triggers (event_id, controller_address, macro_id, time_schedule) VALUES ('PO001', '1709.9', 1, 1)")
            Try
                m_cnr.DB_Access.Close()
                Assert.True(Returns(Sub() m_cnr.I_logevent("0", "1709.9", "PO001", "", 103, "")))
                m_cnr.DB_Hardware.Close()
                Assert.True(Returns(Sub() m_cnr.I_logevent("0", "1709.9", "PO001", "", 103, "")))
            Finally
                m_cnr.Set_ConneX(1)
                m_cnr.DB_Hardware.Execute("DELETE FROM triggers WHERE controller_address = '1709.9'")
            End Try
        End Sub

        ' As the service's start sets them: settings, database, driver 1709 and its Events folder.
        Private Shared Sub Started()
            m_cnr.Start_Main()
            m_cnr.RemotePath = OS.IS2_Lib.ReadSys2("OS", "RemotePath").TrimEnd("\"c)
            OS.IS2_Lib.RemotePath = m_cnr.RemotePath
            OS.IS2_Lib.LocalPath = OS.IS2_Lib.ReadSys2("OS", "LocalPath")
            m_cnr.Set_ConneX(1)
            m_cnr.Driver_ID = 1709
            m_cnr.LocalPath = m_cnr.RemotePath & "\Drivers\1709"
            IO.Directory.CreateDirectory(m_cnr.LocalPath.Replace("\", "/") & "/Events")
        End Sub

        ' True when the call returns within 15 s; one that does not is stopped.
        Private Shared Function Returns(a As Action) As Boolean
            Dim t As New Threading.Thread(Sub() a()) With {.IsBackground = True}
            t.Start()
            If t.Join(15000) Then Return True
            t.Abort()
            Return False
        End Function

        Private Shared Function WaitFor(f As Func(Of Boolean)) As Boolean
            For i As Integer = 1 To 100
                If f() Then Return True
                Threading.Thread.Sleep(100)
            Next
            Return f()
        End Function
    End Class
End Namespace
