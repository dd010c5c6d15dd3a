Imports System.IO
Imports System.Threading
Imports MySqlConnector
Imports Xunit

Namespace GalteLio014

    ''' <summary>Starts the elevator driver (driver 1400, controller 1400.1) under mono-service against the dispatch stand-in (ELI 47241, RCGIF 47243).</summary>
    Public Class GalteLioFixture
        Implements IDisposable

        ''' <summary>
        ''' The two ports are the ones in the controller row's Card_Format1 and Card_Format3.
        ''' Received is the list of frame lines that Frames and the tests search.
        ''' </summary>
        Public ReadOnly Dispatch As New ElevatorDispatch.Dispatcher(47241, 47243)
        ''' <summary>
        ''' The path is built from the system setting RemotePath, with backslashes turned into
        ''' forward slashes. Tests drop command files here.
        ''' </summary>
        Public ReadOnly Commands As String
        Private ReadOnly service As Process

        Public Sub New()
            Using c As New MySqlConnection("Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000")
                c.Open()
                ' Removes driver 1400 and any other type-21000 driver registered under this
                ' machine's upper-cased name, then registers 1400 for it.
                For Each s In {"delete from drivers where driver_id=1400 or (driver_type=21000 and computer_name='" & Environment.MachineName.ToUpper() & "')",
                               "delete from controllers where driver_id=1400",
                               "insert into drivers (driver_id,computer_name,driver_type) values (1400,'" & Environment.MachineName.ToUpper() & "',21000)",
                               "insert into controllers (address,driver_id,controller_address,poll,Card_Format1,Card_Format3) values ('1400.1',1400,1,1,'127.0.0.1:47241','127.0.0.1:47243')"}
                    Using cmd As New MySqlCommand(s, c)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
            Commands = New IS2000_Library.LibFunctions().ReadSys1("OS", "RemotePath").Replace("\", "/") & "/Drivers/1400/Commands/"
            service = StartService("/tmp/vbtests014.lock")
            ' Waits up to 40 s for two heartbeat frames. The result is ignored, so if they never
            ' come, the tests' own waits are what fail.
            WaitFor(Function() Frames("heartbeat").Count >= 2, 40)
        End Sub

        ' GalteLio.exe under mono-service, as the README starts it, with its lock file at lockFile.
        Public Shared Function StartService(lockFile As String) As Process
            ' --no-daemon keeps mono-service in the foreground, so the returned Process is the
            ' service itself and can be killed. MONO_IOMAP=all lets Mono resolve paths
            ' case-insensitively and with backslashes.
            Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & lockFile & " " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalteLio.exe")) With {.UseShellExecute = False}
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            ' A lock file left by an earlier run is deleted, since mono-service uses it to detect
            ' an instance already running.
            File.Delete(lockFile)
            Return Process.Start(info)
        End Function

        Public Function Frames(kind As String) As List(Of String)
            SyncLock Dispatch.Received
                ' The dispatcher adds lines from its own threads, so the list is filtered under
                ' its lock. The surrounding spaces match the kind as a whole word only.
                Return Dispatch.Received.FindAll(Function(l) l.Contains(" " & kind & " "))
            End SyncLock
        End Function

        Public Shared Function WaitFor(done As Func(Of Boolean), seconds As Integer) As Boolean
            Dim t = DateTime.Now.AddSeconds(seconds)
            While DateTime.Now < t
                If done() Then Return True
                Thread.Sleep(200)
            End While
            Return done()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' kill sends the default terminate signal. The service gets up to 20 s to exit before
            ' the dispatcher and the database rows go.
            Process.Start("kill", service.Id.ToString()).WaitForExit()
            service.WaitForExit(20000)
            Dispatch.Stop()
            Using c As New MySqlConnection("Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000"), cmd As New MySqlCommand("delete from controllers where driver_id=1400; delete from drivers where driver_id=1400", c)
                c.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class GalteLioTests
        Implements IClassFixture(Of GalteLioFixture)
        Private ReadOnly f As GalteLioFixture

        Public Sub New(fixture As GalteLioFixture)
            f = fixture
        End Sub

        <Fact>
        Public Sub CommandFileCallAndGrantsReachTheDispatchSystem()
            ' The last line is a call without its destination side (seven words); it is sent too.
            Dim calls = f.Frames("call").Count
            File.WriteAllText(f.Commands & "t014.cm0", "1 1 5 0 1 1 3 1" & vbCrLf & "2 1 _ 12345 1 1 10100" & vbCrLf & "3 1 _ 12345 2 1 011" & vbCrLf & "1 1 6 0 2 1 4" & vbCrLf)
            Assert.True(GalteLioFixture.WaitFor(Function() f.Frames("call").Count >= calls + 2 AndAlso f.Frames("eli").Count >= 2, 15))
            Assert.Contains(" 05 00 0A 00 01 ", f.Frames("call")(0))
            Assert.Contains("cmd=4 len=60", f.Frames("eli")(0))
            Assert.Contains("cmd=6 len=59", f.Frames("eli")(1))
        End Sub

        <Fact>
        Public Sub ControllerFilesRunWhileOnlineAndAreParkedAfterPollOff()
            Dim calls = f.Frames("call").Count
            File.WriteAllText(f.Commands & "a_IS_0_D.001", "1 1 7 0 2 1 9 1" & vbCrLf)
            ' While the controller is online, a controller file is run and produces exactly one
            ' more call frame.
            Assert.True(GalteLioFixture.WaitFor(Function() f.Frames("call").Count = calls + 1, 15))
            File.WriteAllText(f.Commands & "p.cm0", "POLL 1 0" & vbCrLf)
            ' The command file's disappearance shows the driver has taken in POLL 1 0.
            Assert.True(GalteLioFixture.WaitFor(Function() Not File.Exists(f.Commands & "p.cm0"), 15))
            File.WriteAllText(f.Commands & "b_IS_0_D.001", "1 1 7 0 2 1 9 1" & vbCrLf)
            ' A controller file written after poll off is expected to be moved to CBuffer. After 2
            ' s, the unchanged call count shows it was not sent.
            Assert.True(GalteLioFixture.WaitFor(Function() File.Exists(f.Commands & "../CBuffer/b_IS_0_D.001"), 15))
            Thread.Sleep(2000)
            Assert.Equal(calls + 1, f.Frames("call").Count)
        End Sub
    End Class
End Namespace
