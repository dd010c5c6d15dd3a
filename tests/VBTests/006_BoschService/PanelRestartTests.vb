Imports System.IO
Imports BoschPanelStandIn
Imports VBTests.KeyStorage020
Imports Xunit

Namespace BoschService006
    ''' <summary>
    ''' The service under mono-service (driver 1107, panel 1107.1; i_Init connects to port 7700) across a restart of the panel,
    ''' which keeps its event count in a file; the driver resumes from Drivers/boschMode2.ini (put back at the end).
    ''' </summary>
    Public Class PanelRestartTests
        Private Shared ReadOnly Home As String = New IS2000_Library.LibFunctions().ReadSys1("OS", "LocalPath").Replace("\", "/")

        ''' <summary>The event number from which the driver asks the panel at 127.0.0.1 next, as it keeps it.</summary>
        Private Shared Function ResumesFrom(ini As String) As String
            Return If(File.Exists(ini), File.ReadAllLines(ini).FirstOrDefault(Function(l) l.StartsWith("127.0.0.1=")), Nothing)
        End Function

        <Fact>
        Public Sub QueueIsWrittenAndAnEventLoggedWhileThePanelWasDownReachesTheDriver()
            Dim host = Environment.MachineName.ToUpper(), ini = Home & "/Drivers/boschMode2.ini", count = Path.GetTempFileName()
            File.Delete(count)
            Dim iniBefore As String = If(File.Exists(ini), File.ReadAllText(ini), Nothing)
            Dim panel As New PanelStandIn(7700, "Bosch_Auto", count)
            panel.Start()
            KeyStorageServiceFixture.Sql("delete from drivers where driver_id=1107 or (driver_type=11000 and computer_name='" & host & "')",
                "delete from controllers where driver_id=1107", "insert into drivers (driver_id,computer_name,driver_type) values (1107,'" & host & "',11000)",
                "insert into controllers (address,driver_id,controller_address,poll,EC_1_Name,baud_rate,password) values ('1107.1',1107,1,1,'127.0.0.1',7700,'Bosch_Auto')")
            Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:/tmp/vbtests006.lock " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BoschService.exe")) With {.UseShellExecute = False}
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            File.Delete("/tmp/vbtests006.lock")
            Dim service = Process.Start(info)
            Try
                ' Every pass writes the panel's command queue length into its controllers row.
                Assert.True(KeyStorageServiceFixture.WaitFor(Function() KeyStorageServiceFixture.Scalar("select Queue from controllers where address='1107.1'") = "0", 40))
                panel.LogEvent(20, 0, 6, 0, 0)
                Assert.True(KeyStorageServiceFixture.WaitFor(Function() ResumesFrom(ini) = "127.0.0.1=1", 30))
                panel.Stop()
                ' The panel comes back on its port with an event logged while the driver was away.
                panel = New PanelStandIn(7700, "Bosch_Auto", count)
                panel.LogEvent(20, 0, 9, 0, 0)
                panel.Start()
                Assert.True(KeyStorageServiceFixture.WaitFor(Function() ResumesFrom(ini) = "127.0.0.1=2", 60))
            Finally
                Process.Start("kill", service.Id.ToString()).WaitForExit()
                service.WaitForExit(20000)
                panel.Stop()
                KeyStorageServiceFixture.Sql("delete from controllers where driver_id=1107", "delete from drivers where driver_id=1107")
                If iniBefore Is Nothing Then File.Delete(ini) Else File.WriteAllText(ini, iniBefore)
                File.Delete(count)
                Directory.Delete(New IS2000_Library.LibFunctions().ReadSys1("OS", "RemotePath").Replace("\", "/") & "/Drivers/1107", True)
            End Try
        End Sub
    End Class
End Namespace
