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
    End Class
End Namespace
