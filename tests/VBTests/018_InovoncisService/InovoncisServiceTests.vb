Imports System.IO
Imports IS2000Common
Imports InovonicsInterface
Imports MySqlConnector
Imports Xunit
Imports Inovoncis_Service

Namespace InovoncisService018
    ''' <summary>018 jobs: receiver events handed on by InovonicsManager to the driver (behind its licence check).</summary>
    Public Class InovoncisServiceTests
        Private Shared Sub Sql(text As String)
            Using c As New MySqlConnection("Server=localhost;Database=IS2000;User ID=is2000;Password=is2000"), cmd = c.CreateCommand()
                c.Open()
                cmd.CommandText = text
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Sub Reading(serial As String, index As Integer, value As String)
            Dim m As New ISMessage()
            m.results.Add("event0", "SE015|" & Now.ToString("MMM dd, yyyy  HH:mm:ss") & "|" & serial & "|TEMPERATURE|" & index & "|" & value)
            InovonicsManager.Instance.HandleEvent(Nothing, New ISMessageArgs With {.message = m})
        End Sub

        <Fact>
        Public Sub ReadingIsStoredAndOverLimitRaisesSE015()
            Sql("DELETE FROM sub_controllers WHERE address LIKE '271.%'; DELETE FROM devices WHERE address LIKE '271.%'; " &
                "INSERT INTO sub_controllers (address, sub_controller_address, serial_number, description) VALUES ('271.1.5', 5, '40975', 'Probe'), ('271.1.6', 6, '40976', 'Cellar');" &
                "INSERT INTO devices (address, shunt_time, enabled) VALUES ('271.0.5.I1', 80, 1), ('271.0.6.I1', 80, 1)")
            Dim dir As String = Path.Combine(Path.GetTempPath(), "inov018-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir & "/Events") : Directory.CreateDirectory(dir & "/Status")
            DriverModule.Start_Main()
            DriverModule.Set_ConneX(1)
            DriverModule.Driver_ID = 271 : DriverModule.LocalPath = dir : DriverModule.RemotePath = dir
            ReDim DriverModule.Controller(254) : ReDim DriverModule.Write_Status(254)
            ReDim DriverModule.Controller(0).Temp1(256) : ReDim DriverModule.Controller(0).Temp2(256)
            SystemBridge.Features.Temp_Sensor = 1   ' the state after a passed licence check
            SystemBridge.IS2_Lib.RemotePath = dir   ' where the library drops the events it logs (.evn)

            Reading("40976", 0, "21.5000")
            DriverModule.Controller(0).Time1 = 0    ' the next reading falls outside the 120 s window
            Reading("40975", 0, "85.2500")

            Dim status As String = File.ReadAllText(dir & "/Status/Driver")
            Assert.Contains("6=1;6;40976;Cellar;21.5000", status)
            Assert.Contains("5=1;5;40975;Probe;85.2500", status)
            Dim logged = Directory.GetFiles(dir & "/Events", "*.evn").Select(Function(f) CStr(SystemBridge.IS2_Lib.xKeyShow(File.ReadAllText(f), "IMY"))).ToList()
            Assert.Contains(logged, Function(l) l.Contains("271.0.5.I1") And l.Contains("SE015"))
            Assert.DoesNotContain(logged, Function(l) l.Contains("271.0.6.I1"))

            ' A second-input resistance above the first table entry reads as that entry's temperature.
            DriverModule.gTemp(0) = -40 : DriverModule.gRes(0) = 10000
            Reading("40976", 1, "20000")
            Assert.Contains("6=1;6;40976;Cellar;21.5000    -40", File.ReadAllText(dir & "/Status/Driver"))
        End Sub

        ' A four-digit code from controller_commands: "9103 1 5" runs i_Init for 271.5, which clears its poll flag (no
        ' controllers row turns it on again).
        <Fact>
        Public Sub ReinitCommandFromTheDatabaseInitialisesTheController()
            SystemBridge.IS2_Lib = New IS2000_Library.LibFunctions()
            SystemBridge.IS2_Lib.init()
            SystemBridge.IS2_Lib.SQL_Server = 4
            DriverModule.DB_Hardware = New ADODB.Connection()
            DriverModule.DB_Hardware.Open(SystemBridge.IS2_Lib.ReadSys2("OS", "Cxn_Hardware"), "is2000", "is2000")
            DriverModule.Driver_ID = 271
            ReDim DriverModule.PollDriver(254) : DriverModule.PollDriver(5) = 1
            Sql("DELETE FROM controllers WHERE address = '271.5'; INSERT INTO controller_commands (address, cmd) VALUES ('271.1', '9103 1 5')")
            DriverModule.Exec_dbCMDs()
            Assert.Equal(0S, DriverModule.PollDriver(5))
        End Sub
    End Class
End Namespace
