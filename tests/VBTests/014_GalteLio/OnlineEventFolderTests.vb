Imports System.IO
Imports MySqlConnector
Imports Xunit

Namespace GalteLio014

    ''' <summary>The elevator driver started under mono-service against the dispatch stand-in: driver 2914, controller 2914.1 (ELI 47291, RCGIF 47293), and stand-alone.</summary>
    Public Class OnlineEventFolderTests

        ''' <summary>
        ''' All the statements run in order on one connection.
        ''' </summary>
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
            ' Driver 2914 gets its own ports, 47291 and 47293. Any other type-21000 driver
            ' registered under this host name is deleted first.
            Sql("delete from drivers where driver_id=2914 or (driver_type=21000 and computer_name='" & host & "')",
                "delete from controllers where driver_id=2914",
                "insert into drivers (driver_id,computer_name,driver_type) values (2914,'" & host & "',21000)",
                "insert into controllers (address,driver_id,controller_address,poll,Card_Format1,Card_Format3) values ('2914.1',2914,1,1,'127.0.0.1:47291','127.0.0.1:47293')")
            Dim L As New IS2000_Library.LibFunctions()
            Dim remote = L.ReadSys1("OS", "RemotePath").Replace("\", "/")
            Dim dispatch As New ElevatorDispatch.Dispatcher(47291, 47293)
            ' This service uses its own lock file, separate from the fixture's
            ' /tmp/vbtests014.lock.
            Dim service = GalteLioFixture.StartService("/tmp/vbtests014h29.lock")
            Try
                ' Event files of driver 2914 are decoded with xKeyShow and the key "IMY". The
                ' controller's online event PO001 can take up to 60 s to appear.
                Assert.True(GalteLioFixture.WaitFor(Function() Directory.GetFiles(remote & "/Events", "2914_*.evn").Any(
                    Function(f) CStr(L.xKeyShow(File.ReadAllText(f), "IMY")).Contains("'PO001'")), 60))
            Finally
                ' Cleanup runs even when the assertion fails. The service is stopped first, then
                ' its rows, its event files and its driver folder are removed.
                Process.Start("kill", service.Id.ToString()).WaitForExit()
                service.WaitForExit(20000)
                dispatch.Stop()
                Sql("delete from controllers where driver_id=2914", "delete from drivers where driver_id=2914")
                For Each f In Directory.GetFiles(remote & "/Events", "2914_*.*") : File.Delete(f) : Next
                Directory.Delete(remote & "/Drivers/2914", True)
            End Try
        End Sub

        ' With StandAlone=1 in the driver's ini the service opens no database, keeps driver ID 0 and links the controllers of
        ' the ini sections Controller_0.<n> (ELI 47281, RCGIF 47283) with the dispatch stand-in.
        <Fact>
        Public Sub StandAloneStartLinksTheControllerOfTheIniSettings()
            Dim remote = New IS2000_Library.LibFunctions().ReadSys1("OS", "RemotePath").Replace("\", "/")
            Dim ini = remote & "/Drivers/21000.ini"
            ' Any existing 21000.ini is kept so it can be put back in Finally; Nothing means there
            ' was none.
            Dim kept = If(File.Exists(ini), File.ReadAllText(ini), Nothing)
            File.WriteAllText(ini, "[General]" & vbCrLf & "StandAlone=1" & vbCrLf & "[Controller_0.1]" & vbCrLf & "Poll=1" & vbCrLf &
                              "Card_Format1=127.0.0.1:47281" & vbCrLf & "Card_Format3=127.0.0.1:47283" & vbCrLf)
            Dim dispatch As New ElevatorDispatch.Dispatcher(47281, 47283)
            Dim service = GalteLioFixture.StartService("/tmp/vbtests014sa.lock")
            Try
                Assert.True(GalteLioFixture.WaitFor(Function()
                                                        SyncLock dispatch.Received
                                                            ' Each link's heartbeat line starts with its own
                                                            ' port, so both ports having one proves both links
                                                            ' are up. The list is read under its lock, as Frames
                                                            ' does.
                                                            Return dispatch.Received.Exists(Function(l) l.StartsWith("47281 heartbeat")) AndAlso
                                                                dispatch.Received.Exists(Function(l) l.StartsWith("47283 heartbeat"))
                                                        End SyncLock
                                                    End Function, 40))
            Finally
                Process.Start("kill", service.Id.ToString()).WaitForExit()
                service.WaitForExit(20000)
                dispatch.Stop()
                ' An ini that existed before is restored; one the test created is deleted.
                If kept Is Nothing Then File.Delete(ini) Else File.WriteAllText(ini, kept)
                If Directory.Exists(remote & "/Drivers/0") Then Directory.Delete(remote & "/Drivers/0", True)
            End Try
        End Sub
    End Class
End Namespace
