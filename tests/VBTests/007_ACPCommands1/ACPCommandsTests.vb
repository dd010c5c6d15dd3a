Imports Xunit

Namespace ACPCommands007
    ' ACP_Commands.exe run as 015's Shell_Outputs starts it, against the pull-SDK stand-in (stubs/plcommpro).
    Public Class ACPCommandsTests
        Private Shared ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "plc007-" & Guid.NewGuid().ToString("N"))

        Private Shared Sub Run(args As String)
            Dim info As New ProcessStartInfo("mono", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ACP_Commands.exe") & " " & args) With {.UseShellExecute = False}
            info.EnvironmentVariables("PLCOMMPRO_DIR") = Dir
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            Using p = Process.Start(info)
                Assert.True(p.WaitForExit(30000))
            End Using
        End Sub

        ' A timed door command (type 1, door 2, command 3, 7 s) reaches the panel as ControlDevice operation 1.
        <Fact>
        Public Sub OutputCommandReachesThePanel()
            Run("1500.2~127.0.0.158~output~1|2|3|7")
            Assert.Contains("1 2 1 7", IO.File.ReadAllText(IO.Path.Combine(Dir, "127.0.0.158", "control.txt")))
        End Sub

        ' An argument without its four "~" parts is refused: the panel is never connected.
        <Fact>
        Public Sub ShortArgumentIsRefused()
            Run("1500.2~127.0.0.159~output")
            Assert.False(IO.Directory.Exists(IO.Path.Combine(Dir, "127.0.0.159")))
        End Sub

        ' Two runs each log an event (SE066, holidays written): both event files stay for the service to read.
        <Fact>
        Public Sub EventsOfTwoRunsAreBothKept()
            Dim events = Replace(New IS2000_Library.LibFunctions().ReadSys2("OS", "RemotePath"), "\", "/") & "/Drivers/1507/Events"
            IO.Directory.CreateDirectory(events)
            Run("1507.1~127.0.0.161~write_table~holiday|Holiday=20240101" & vbTab & "HolidayType=1" & vbTab & "Loop=1|0")
            Run("1507.2~127.0.0.161~write_table~holiday|Holiday=20240102" & vbTab & "HolidayType=1" & vbTab & "Loop=1|0")
            Assert.Equal(2, IO.Directory.GetFiles(events, "*.evt").Length)
        End Sub

        ' Read_Table writes the user table's card numbers (CardNo) in the Card# column of Data\Cards<ca>.txt.
        <Fact>
        Public Sub UserTableListsTheCardNumbers()
            Dim ip = "127.0.0.160", local = IO.Path.Combine(Dir, "home"), f = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
            IO.Directory.CreateDirectory(IO.Path.Combine(Dir, ip))
            IO.Directory.CreateDirectory(IO.Path.Combine(local, "Data"))
            IO.File.WriteAllText(IO.Path.Combine(Dir, ip, "user.txt"), "CardNo=4321" & vbTab & "Pin=7" & vbTab & "Password=55" & vbTab & "Group=1" & vbTab & "StartTime=20240101" & vbTab & "EndTime=20241231" & vbCrLf)
            Environment.SetEnvironmentVariable("PLCOMMPRO_DIR", Dir)
            GetType(ACP_Commands1.Module1).GetField("LocalPath", f).SetValue(Nothing, local)
            GetType(ACP_Commands1.Module1).GetField("hAdr", f).SetValue(Nothing, ACP_Commands1.ZK.Connect("protocol=TCP,ipaddress=" & ip & ",port=4370,timeout=2000,passwd="))
            ACP_Commands1.Module1.Read_Table(1, "user", "")
            Assert.Equal("4321" & vbTab & "55" & vbTab & "1" & vbTab & "2024-01-01" & vbTab & "2024-12-31", IO.File.ReadAllLines(IO.Path.Combine(local, "Data", "Cards001.txt"))(1))
        End Sub
    End Class
End Namespace
