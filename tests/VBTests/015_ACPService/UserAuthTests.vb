Imports VBTests.KeyStorage020
Imports Xunit
Imports ACP_Service

Namespace ACPService015
    ' A user download (116) as a command file, run as Main_Process runs Exec_CMDs and Process_Q, against the
    ' pull-SDK stand-in (stubs/plcommpro): the doors and time zones come from the level's acl rows.
    Public Class UserAuthTests
        <Fact>
        Public Sub UserDownloadTakesDoorsAndTimeZonesFromTheAccessLevel()
            Dim ca = PanelJobsTests.Panel()
            PanelJobsTests.Logged()
            m_cnr.Controller(ca).ProcessingCommandLockObject = New Object()
            Const Clean = "delete from acl where acl_id = 1503; delete from acrg where acrg_id = 1503"
            ' Level 1503 of region 2: reader 2 (door 2) in schedule 5, reader group 1503 (door 4) in 6;
            ' another controller's reader, another region and a schedule of 0 give no door.
            KeyStorageServiceFixture.Sql(Clean, "insert into acl (acl_id, region_id, device_address, acrg_id, time_schedule) values " &
                "(1503, 2, '1500.1.1.R2', 0, 5), (1503, 2, 'G', 1503, 6), (1503, 2, '1500.2.1.R1', 0, 5), (1503, 2, '1500.1.1.R3', 0, 0), (1503, 3, '1500.1.1.R1', 0, 5)",
                "insert into acrg (acrg_id, region_id, device_address, time_schedule) values (1503, 2, '1500.1.1.R4', 0)")
            Try
                ' A user update (9304) after the download sends its own authorisation and leaves the batched ones alone.
                PanelJobsTests.RunCommandFile(ca, "u.cm0", "116 0 1 4711 1503 2" & vbCrLf & UserLine("9304", 4712))
                Dim rows = IO.File.ReadAllLines(IO.Path.Combine(PanelJobsTests.Dir, PanelJobsTests.Ip, "userauthorize.txt")).Where(Function(l) l.StartsWith("Pin=4711" & vbTab)).ToList()
                Assert.Equal({"Pin=4711" & vbTab & "AuthorizeTimezoneId=5" & vbTab & "AuthorizeDoorId=2",
                              "Pin=4711" & vbTab & "AuthorizeTimezoneId=6" & vbTab & "AuthorizeDoorId=8"}, rows)
            Finally
                KeyStorageServiceFixture.Sql(Clean)
                ZK.DeleteDeviceData(m_cnr.hAdr(ca), "user", "CardNo=4712", "")
            End Try
        End Sub

        ' A user record line (304 and the like): code, level, controller 1, flags 1, card/pin, and zeros up to field 47.
        Private Shared Function UserLine(code As String, pin As Integer) As String
            Return code & " 0 1 1 " & pin & String.Concat(Enumerable.Repeat(" 0", 43))
        End Function

        ' With card updates off, a closing 9304 writes nothing, and the user lines before it still reach the panel.
        <Fact>
        Public Sub UserLinesBeforeAnUnwrittenUpdateReachThePanel()
            Dim ca = PanelJobsTests.Panel()
            PanelJobsTests.Logged()
            m_cnr.Controller(ca).ProcessingCommandLockObject = New Object()
            m_cnr.No_Card_Update = 1
            Try
                PanelJobsTests.RunCommandFile(ca, "v.cm0", UserLine("304", 4801) & vbCrLf & UserLine("9304", 4802))
            Finally
                m_cnr.No_Card_Update = 0
            End Try
            Dim users = IO.File.ReadAllText(IO.Path.Combine(PanelJobsTests.Dir, PanelJobsTests.Ip, "user.txt"))
            ZK.DeleteDeviceData(m_cnr.hAdr(ca), "user", "CardNo=4801", "")
            Assert.Contains("CardNo=4801" & vbTab, users)
            Assert.DoesNotContain("CardNo=4802" & vbTab, users)
        End Sub

        ' A PIN-only line's card ("i" and the personnel id) names the person of that id.
        <Fact>
        Public Sub PersonnelIdCardNamesTheCardholder()
            PanelJobsTests.Logged()
            KeyStorageServiceFixture.Sql("delete from personnel where id = 1551", "insert into personnel (id, first_name, last_name) values (1551, 'Ann', 'Lee')")
            Try
                Assert.Equal("Ann Lee", m_data.R_Card("i1551", "Name"))
            Finally
                KeyStorageServiceFixture.Sql("delete from personnel where id = 1551")
            End Try
        End Sub
    End Class
End Namespace
