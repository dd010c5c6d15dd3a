Imports System.IO
Imports VBTests.KeyStorage020
Imports Xunit

Namespace GalteLio014

    ''' <summary>Events dropped into the driver's Events folder (as the driver itself writes them) of the service that
    ''' GalteLioFixture starts; their statements go through TSQL to MariaDB.</summary>
    Public Class MariaDbEventTests
        Implements IClassFixture(Of GalteLioFixture)
        Private ReadOnly f As GalteLioFixture
        Private ReadOnly Drivers As String

        Public Sub New(fixture As GalteLioFixture)
            f = fixture
            Drivers = Path.GetFullPath(f.Commands & "../..") & "/"
        End Sub

        Private Sub LogEvent(src As String, e As String, c As String)
            Dim evt = Drivers & "1400/" & Guid.NewGuid().ToString("N") & ".evt"
            File.WriteAllText(evt, "[OS]" & vbCrLf & "0=0" & vbCrLf & "1=" & src & vbCrLf & "2=" & e & vbCrLf & "3=" & c & vbCrLf & "4=103" & vbCrLf & "5=" & vbCrLf)
            File.Move(evt, Drivers & "1400/Events/" & Path.GetFileName(evt))
        End Sub

        ' The text of the command files in a driver's Commands folder.
        Private Function Written(driver As String) As String
            Return String.Join(vbLf, Directory.GetFiles(Drivers & driver & "/Commands").Select(Function(p) File.ReadAllText(p)))
        End Function

        ' PO001 of the controller finds its trigger, the schedule (Chk_Time, ordered by interval) is on, and the macro
        ' writes its output command (002) into driver 1439's Commands folder.
        <Fact>
        Public Sub OnlineEventRunsTheTriggerMacroInItsSchedule()
            Directory.CreateDirectory(Drivers & "1439/Commands")
            KeyStorageServiceFixture.Sql("insert into timeschedules (region_id,timeschedule_id,`interval`,begin_time,end_time,holiday,sunday,monday,tuesday,wednesday,thursday,friday,saturday) values (0,39,1,0,2359,1,1,1,1,1,1,1,1);" &
                "insert into triggers (controller_address,event_id,time_schedule,macro_id) values ('1400.1','PO001',39,39);" &
                "insert into macros (controller_address,macro_id,address,command,property1) values ('1400.1',39,'1439.5.O3',2,'250')")
            Try
                LogEvent("1400.1", "PO001", "")
                Assert.True(GalteLioFixture.WaitFor(Function() Written("1439").Contains("002 0Ecn0030025000005"), 20), Written("1439"))
            Finally
                KeyStorageServiceFixture.Sql("delete from timeschedules where timeschedule_id=39; delete from triggers where macro_id=39; delete from macros where macro_id=39")
                Directory.Delete(Drivers & "1439", True)
            End Try
        End Sub

        ' IO002 calls up camera 3 on monitor 2 of video controller 1439.1, which sits on an interconnect (type 50): the
        ' command goes to the interconnect's driver 1440 (its password 1440.0005), out on the channel of its
        ' sub-controller's comm_channel (4: channel 2).
        <Fact>
        Public Sub CameraCallUpOnAnInterconnectUsesTheSubControllersChannel()
            Dim ini = Drivers & "../camera1400.ini"
            Directory.CreateDirectory(Drivers & "1439/Commands") : Directory.CreateDirectory(Drivers & "1440/Commands")
            File.WriteAllText(ini, "[1400.1.0.P1]" & vbCrLf & "Monitor1=1439.1.1.M0002" & vbCrLf & "Camera1=1439.1.1.C0003" & vbCrLf & "Protocol1=<Mon>,<Cam>" & vbCrLf)
            KeyStorageServiceFixture.Sql("insert into controllers (address,driver_id,controller_address,connection_type,baud_rate,password) values ('1439.1',1439,1,50,9600,'1440.0005');" &
                "insert into sub_controllers (address,comm_channel) values ('1439.1.1',4)")
            Try
                LogEvent("1400.1.0.P1", "IO002", "")
                Assert.True(GalteLioFixture.WaitFor(Function() Written("1440").Contains("320 0005 9600 0 2 322C330"), 20), Written("1440"))
                Assert.Equal("", Written("1439"))
            Finally
                KeyStorageServiceFixture.Sql("delete from controllers where address='1439.1'; delete from sub_controllers where address='1439.1.1'")
                File.Delete(ini)
                Directory.Delete(Drivers & "1439", True) : Directory.Delete(Drivers & "1440", True)
            End Try
        End Sub

        ' A card granted (RO001) at reader 1400.1.0.R1 records the reader and the time in the card holder's row.
        <Fact>
        Public Sub CardGrantSetsLastReaderAndLastUsed()
            Dim id = KeyStorageServiceFixture.Scalar("insert into personnel (first_name,last_name,card_number) values ('Ann','Lee',391439); select last_insert_id()")
            Try
                LogEvent("1400.1.0.R1", "RO001", "391439")
                Assert.True(GalteLioFixture.WaitFor(Function() KeyStorageServiceFixture.Scalar("select last_reader from personnel where id=" & id) = "1400.1.0.R1", 20))
                Assert.True(GalteLioFixture.WaitFor(Function() KeyStorageServiceFixture.Scalar("select last_used from personnel where id=" & id) <> "", 5))
                Assert.InRange(CDate(KeyStorageServiceFixture.Scalar("select last_used from personnel where id=" & id)), Now.AddMinutes(-2), Now.AddMinutes(1))
            Finally
                KeyStorageServiceFixture.Sql("delete from personnel where id=" & id)
            End Try
        End Sub
    End Class
End Namespace
