Imports Xunit
Imports ACP_Service

Namespace ACPService015
    ' A clock set (302) as a command file, run as Main_Process runs Exec_CMDs and Process_Q, against the pull-SDK stand-in
    ' (stubs/plcommpro): the panel's DateTime is the packed time alone, without the GMT and daylight-saving fields.
    Public Class SetClockTests
        <Fact>
        Public Sub ClockCommandSetsThePackedTimeOnly()
            Dim ca = PanelJobsTests.Panel()
            PanelJobsTests.Logged()
            m_cnr.Controller(ca).ProcessingCommandLockObject = New Object()
            PanelJobsTests.RunCommandFile(ca, "t.cm0", "302 1 0 0")
            ' GMT offset 0 and no daylight saving: UTC, packed as 31-day months and 372-day years from 2000.
            Dim u = Date.UtcNow
            Dim packed = ((u.Year - 2000) * 372 + (u.Month - 1) * 31 + u.Day - 1) * 86400L + u.Hour * 3600 + u.Minute * 60 + u.Second
            Dim line = IO.File.ReadAllLines(IO.Path.Combine(PanelJobsTests.Dir, PanelJobsTests.Ip, "params.txt")).Single(Function(l) l.StartsWith("DateTime="))
            Assert.Matches("^DateTime=\d+$", line)
            Assert.InRange(CLng(line.Substring(9)), packed - 10, packed)
        End Sub
    End Class
End Namespace
