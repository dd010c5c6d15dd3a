' Downloads of IS2000_Library (008) in a process with no display, as a service runs them: every row and every driver.
Imports System.IO
Imports Xunit

Public Class HeadlessDownloadTests
    Shared ReadOnly Display As String = Environment.GetEnvironmentVariable("DISPLAY")

    ' As a program starts the library: paths from the registry, then the database connections.
    Friend Shared Function Start() As IS2000_Library.LibFunctions
        ' init sets up the library first, and each of the five database connections is then opened
        ' with argument 1, in the same order in both test classes.
        Dim f As New IS2000_Library.LibFunctions
        f.init()
        For Each name In {"access", "hardware", "alarms", "events", "audits"}
            f.Init_CXN(name, 1)
        Next
        Return f
    End Function

    ' The text of the newest command file of driver d whose name holds part.
    Friend Shared Function CommandFile(L As IS2000_Library.LibFunctions, d As Integer, part As String) As String
        ' Files are sorted by last write time and the newest is taken. Last() throws when nothing
        ' matches, so a download that wrote no file fails the test right here.
        Dim f = New DirectoryInfo(L.RemotePath & "\Drivers\" & d & "\Commands").GetFiles("*" & part & "*").OrderBy(Function(x) x.LastWriteTimeUtc).Last()
        Return File.ReadAllText(f.FullName)
    End Function

    <Fact> Sub Macros_and_time_schedules_of_a_later_driver_without_display()
        ' Clearing DISPLAY makes this process look like a service with no display. The value saved
        ' at class load is put back in Finally.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Dim L = Start()
        Try
            L.Do_Not_Show = 1
            ' Drivers 3000 and 3001 are both seeded, but the rows below belong only to 3001, the
            ' later driver.
            L.Execute_DB_Hardware("replace into drivers (driver_id, computer_name) values (3000, 'H30A'), (3001, 'H30B')")
            L.Execute_DB_Hardware("replace into regions (address, region_id) values ('3001.1', 3001)")
            L.Execute_DB_Hardware("replace into controllers (address, driver_id, controller_address, physical_address, controller_type, poll) values ('3001.1', 3001, 1, 1, 12000, 1)")
            Directory.CreateDirectory(L.RemotePath & "\Drivers\3001\Commands")
            L.Execute_DB_Access("insert into macros (controller_address, macro_id, action_prefix, address, command) values ('3001.1', 3, 0, '3001.1.0.I5', 1), ('3001.1', 4, 0, '3001.1.0.I6', 1)")
            L.I_macros("3001.1")
            Dim macros = CommandFile(L, 3001, "mac_D.001")
            ' Macro 3 on input address '3001.1.0.I5' becomes a line that ends with its input
            ' number 5 and command 1.
            Assert.Contains("118 0 1 3 1 1 5 1" & vbCrLf, macros)
            Assert.Contains("118 0 1 4 1 1 6 1" & vbCrLf, macros)
            L.Execute_DB_Access("insert into timeschedules (region_id, timeschedule_id, `interval`, begin_time, end_time, holiday, monday) values (3001, 2, 1, 830, 1700, 0, 1)")
            L.I_Time("3001.1")
            ' Begin time 830 and end time 1700 appear as 510 and 1020, which is 8×60+30 and 17×60
            ' minutes after midnight.
            Assert.StartsWith("1103 0 1 2 2 12 2 510 1020", CommandFile(L, 3001, "time001_D.001"))
        Finally
            L.Execute_DB_Access("delete from timeschedules where region_id = 3001")
            L.Execute_DB_Access("delete from macros where controller_address = '3001.1'")
            L.Execute_DB_Hardware("delete from controllers where address = '3001.1'")
            L.Execute_DB_Hardware("delete from regions where address = '3001.1'")
            L.Execute_DB_Hardware("delete from drivers where driver_id in (3000, 3001)")
            ' The whole driver folder is deleted recursively, so a later run starts with no old
            ' command files.
            Directory.Delete(L.RemotePath & "\Drivers\3001", True)
            Environment.SetEnvironmentVariable("DISPLAY", Display)
        End Try
    End Sub
End Class
