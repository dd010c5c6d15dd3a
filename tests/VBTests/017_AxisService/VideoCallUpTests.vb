Imports System.IO
Imports AxisDevice
Imports Xunit
Imports Axis_Service

Namespace AxisService017
    ''' <summary>Driver 1739 with one A1001 on a stand-in, begun behind the licence check as AxisServiceTests; its input
    ''' camera (camera1739.ini) is camera 3 on monitor 2 of video controller 1759.1, which sits on an interconnect
    ''' (connection type 50, password 1760.0005: the interconnect's driver 1760) whose sub-controller 1759.1.1 has comm_channel 4.</summary>
    Public Class VideoCallUpTests

        ' The input event from the device's stream calls up the camera: the command file for the video driver goes out
        ' to the interconnect's driver, on channel 2 of the interconnect.
        <Fact>
        Public Sub InputEventCallsUpTheCameraOnTheSubControllersChannel()
            Dim device As New AxisDeviceStandIn(18239, "root", "pass17")
            Dim work = Path.Combine(Path.GetTempPath(), "axis017v-" & Guid.NewGuid().ToString("N"))
            Const Cleanup As String = "DELETE FROM drivers WHERE driver_id = 1739; DELETE FROM controllers WHERE driver_id IN (1739, 1759); DELETE FROM sub_controllers WHERE address = '1759.1.1';"
            AxisServiceTests.Sql(Cleanup & "INSERT INTO drivers (driver_id, computer_name, driver_type) VALUES (1739, 'AXIS017V', 26000);" &
                "INSERT INTO controllers (address, driver_id, controller_address, poll, controller_type, EC_1_Name, baud_rate, password, site, gmt_offset, daylight_saving, connection_type) VALUES " &
                "('1739.1', 1739, 1, 1, 26000, '127.0.0.1', 18239, 'pass17', 0, 0, 0, 0), ('1759.1', 1759, 1, 0, 0, '', 9600, '1760.0005', 0, 0, 0, 50);" &
                "INSERT INTO sub_controllers (address, comm_channel) VALUES ('1759.1.1', 4)")
            For Each d In {"Events", "Commands", "CBuffer", "Status", "Data", "Drivers/1759/Commands", "Drivers/1760/Commands"}
                Directory.CreateDirectory(Path.Combine(work, d))
            Next
            File.WriteAllText(Path.Combine(work, "camera1739.ini"), "[1739.1.0.P1]" & vbCrLf & "Monitor1=1759.1.1.M0002" & vbCrLf & "Camera1=1759.1.1.C0003" & vbCrLf & "Protocol1=<Mon>,<Cam>" & vbCrLf)
            Dim sent As Func(Of String) = Function() String.Join(vbLf, Directory.GetFiles(Path.Combine(work, "Drivers/1760/Commands")).Select(Function(p) File.ReadAllText(p)))
            Try
                device.Start()
                AntipassbackControl.Start_Main()
                AntipassbackControl.Set_ConneX(1)
                AntipassbackControl.Driver_ID = 1739 : AntipassbackControl.LocalPath = work : AntipassbackControl.RemotePath = work
                SystemUtilities.IS2_Lib.RemotePath = work
                ReDim AntipassbackControl.Controller(254) : ReDim AntipassbackControl.Write_Status(254) : ReDim AntipassbackControl.PollDriver(254)
                ReDim AntipassbackControl.Controller(1).FirstMan(5) : ReDim AntipassbackControl.Controller(1).DoorVerify(5)
                AntipassbackControl.i_Init("I")
                Assert.True(AxisServiceTests.WaitFor(Function()
                                                         SyncLock device.Seen
                                                             Return device.Seen.Any(Function(s) s.StartsWith("stream "))
                                                         End SyncLock
                                                     End Function))
                device.Emit(AxisDeviceStandIn.Notification("tns1:Device/tnsaxis:IO/Port", "<tt:SimpleItem Name=""port"" Value=""0""/>", "<tt:SimpleItem Name=""state"" Value=""1""/>"))
                Assert.True(AxisServiceTests.WaitFor(Function() sent().Contains("320 0005 9600 0 2 322C330"), 15), sent())
                Assert.Empty(Directory.GetFiles(Path.Combine(work, "Drivers/1759/Commands")))
            Finally
                ' The stand-in stays up until the process ends, as in AxisServiceTests.
                AxisServiceTests.Sql(Cleanup)
                Directory.Delete(work, True)
            End Try
        End Sub
    End Class
End Namespace
