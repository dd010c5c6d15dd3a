Imports System.IO
Imports VBTests.KeyStorage020
Imports Xunit

Namespace GalteLio014

    ''' <summary>The elevator driver (driver 2939, controller 2939.1) stopped under mono-service while a controller event still
    ''' needs the database, against the dispatch stand-in (ELI 47295, RCGIF 47297): the service ends.</summary>
    Public Class ShutdownTests
        Private Shared ReadOnly Remote As String = New IS2000_Library.LibFunctions().ReadSys1("OS", "RemotePath").Replace("\", "/")
        Private Shared ReadOnly Folder As String = Remote & "/Drivers/2939/"

        ' Starts the service with `triggers` PO001 trigger rows of the controller (schedule 939 has no interval, so none runs its
        ' macro), hands it to halt(), which stops it, and tells whether the process then ended within 20 s.
        Private Shared Function EndsAfter(triggers As Integer, halt As Action(Of Process)) As Boolean
            Dim host = Environment.MachineName.ToUpper()
            KeyStorageServiceFixture.Sql("delete from drivers where driver_id=2939 or (driver_type=21000 and computer_name='" & host & "')",
                "delete from controllers where driver_id=2939", "delete from triggers where controller_address='2939.1'",
                "insert into drivers (driver_id,computer_name,driver_type) values (2939,'" & host & "',21000)",
                "insert into controllers (address,driver_id,controller_address,poll,Card_Format1,Card_Format3) values ('2939.1',2939,1,1,'127.0.0.1:47295','127.0.0.1:47297')",
                "insert into triggers (controller_address,event_id,time_schedule,macro_id) select '2939.1','PO001',939,939 from seq_0_to_" & triggers & " where seq > 0")
            Dim dispatch As New ElevatorDispatch.Dispatcher(47295, 47297)
            Dim service = GalteLioFixture.StartService("/tmp/vbtests014s39.lock")
            Try
                halt(service)
                Return service.WaitForExit(20000)
            Finally
                If Not service.HasExited Then service.Kill()
                service.WaitForExit()
                dispatch.Stop()
                KeyStorageServiceFixture.Sql("delete from controllers where driver_id=2939", "delete from drivers where driver_id=2939", "delete from triggers where controller_address='2939.1'")
                For Each f In Directory.GetFiles(Remote & "/Events", "2939_*.*") : File.Delete(f) : Next
                Directory.Delete(Folder, True)
            End Try
        End Function

        ' SIGTERM while the online event's trigger rows are being checked (30000 rows take some seconds): the rows left meet, in
        ' Chk_Time, the connections that OnStop closed.
        <Fact>
        Public Sub StopWhileTriggersAreCheckedEndsTheService()
            Assert.True(EndsAfter(30000, Sub(service)
                                             Assert.True(GalteLioFixture.WaitFor(Function() Directory.Exists(Folder & "Events") AndAlso Directory.GetFiles(Folder & "Events").Any(), 60))
                                             Threading.Thread.Sleep(500)
                                             Process.Start("kill", service.Id.ToString()).WaitForExit()
                                         End Sub))
        End Sub

        ' A fin command with a controller event waiting, both there at the start: the event's trigger query meets the connections
        ' that fin closed; then SIGTERM.
        <Fact>
        Public Sub FinWithAnEventWaitingEndsTheService()
            Directory.CreateDirectory(Folder & "Commands")
            Directory.CreateDirectory(Folder & "Events")
            File.WriteAllText(Folder & "Events/x.evt", "[OS]" & vbCrLf & "0=0" & vbCrLf & "1=2939.1" & vbCrLf & "2=PO003" & vbCrLf & "3=" & vbCrLf & "4= 103" & vbCrLf & "5=" & vbCrLf)
            File.WriteAllText(Folder & "Commands/f.cm0", "fin" & vbCrLf)
            Assert.True(EndsAfter(0, Sub(service)
                                         Assert.True(GalteLioFixture.WaitFor(Function() Not File.Exists(Folder & "Commands/f.cm0"), 60))
                                         Threading.Thread.Sleep(2000)
                                         Process.Start("kill", service.Id.ToString()).WaitForExit()
                                     End Sub))
        End Sub
    End Class
End Namespace
