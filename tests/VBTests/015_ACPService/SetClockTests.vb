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
            ' UTC plus the given hours, packed as 31-day months and 372-day years from 2000.
            Dim packed = Function(h As Integer)
                             Dim u = Date.UtcNow.AddHours(h)
                             Return ((u.Year - 2000) * 372 + (u.Month - 1) * 31 + u.Day - 1) * 86400L + u.Hour * 3600 + u.Minute * 60 + u.Second
                         End Function
            Dim sent = Function() IO.File.ReadAllLines(IO.Path.Combine(PanelJobsTests.Dir, PanelJobsTests.Ip, "params.txt")).Single(Function(l) l.StartsWith("DateTime="))
            ' GMT offset 0 and no daylight saving: UTC.
            PanelJobsTests.RunCommandFile(ca, "t.cm0", "302 1 0 0")
            Assert.Matches("^DateTime=\d+$", sent())
            Assert.InRange(CLng(sent().Substring(9)), packed(0) - 10, packed(0))
            ' Australian daylight saving (rule 2) with the panel's clock in February of this year: an hour ahead of UTC.
            m_cnr.Controller(ca).DateTime = Date.Now.Year & "-02-01 12:00:00"
            PanelJobsTests.RunCommandFile(ca, "t.cm0", "302 1 0 2")
            Assert.InRange(CLng(sent().Substring(9)), packed(1) - 10, packed(1))
        End Sub
    End Class
End Namespace
