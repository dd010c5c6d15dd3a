Imports System.IO
Imports MySqlConnector
Imports Xunit

Namespace GalteLio014

    ''' <summary>The elevator driver (driver 2914, controller 2914.1) started under mono-service against the dispatch stand-in (ELI 47291, RCGIF 47293).</summary>
    Public Class OnlineEventFolderTests

        Private Shared Sub Sql(ParamArray lines As String())
            Using c As New MySqlConnection("Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000")
                c.Open()
                For Each s In lines
                    Using cmd As New MySqlCommand(s, c)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        ' The controller's online event goes through the driver's own Events folder to the IS2000 event file in RemotePath\Events.
        <Fact>
        Public Sub OnlineEventOfTheControllerReachesTheEventFiles()
            Dim host = Environment.MachineName.ToUpper()
            Sql("delete from drivers where driver_id=2914 or (driver_type=21000 and computer_name='" & host & "')",
                "delete from controllers where driver_id=2914",
                "insert into drivers (driver_id,computer_name,driver_type) values (2914,'" & host & "',21000)",
                "insert into controllers (address,driver_id,controller_address,poll,Card_Format1,Card_Format3) values ('2914.1',2914,1,1,'127.0.0.1:47291','127.0.0.1:47293')")
            Dim L As New IS2000_Library.LibFunctions()
            Dim remote = L.ReadSys1("OS", "RemotePath").Replace("\", "/")
            Dim dispatch As New ElevatorDispatch.Dispatcher(47291, 47293)
            Dim service = GalteLioFixture.StartService("/tmp/vbtests014h29.lock")
            Try
                Assert.True(GalteLioFixture.WaitFor(Function() Directory.GetFiles(remote & "/Events", "2914_*.evn").Any(
                    Function(f) CStr(L.xKeyShow(File.ReadAllText(f), "IMY")).Contains("'PO001'")), 60))
            Finally
                Process.Start("kill", service.Id.ToString()).WaitForExit()
                service.WaitForExit(20000)
                dispatch.Stop()
                Sql("delete from controllers where driver_id=2914", "delete from drivers where driver_id=2914")
                For Each f In Directory.GetFiles(remote & "/Events", "2914_*.*") : File.Delete(f) : Next
                Directory.Delete(remote & "/Drivers/2914", True)
            End Try
        End Sub
    End Class
End Namespace
