' Jobs of IS2000_Library (008) on MariaDB, the registry and files, with the settings of db/setup.sh.
Imports System.IO
Imports Xunit

Public Class LibFunctionsTests
    ''' <summary>
    ''' Db is the test's own connection, opened in Start and used by Q, so results are read apart
    ''' from the library's connections.
    ''' </summary>
    Shared ReadOnly Db As New ADODB.Connection
    ''' <summary>
    ''' U is unique per run and marks event texts and rows, so a test finds only what it wrote
    ''' itself.
    ''' </summary>
    Shared ReadOnly U As String = Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Shared ReadOnly fields are initialised in the order they are written. Db and U therefore
    ''' exist before Start runs here and opens Db.
    ''' </summary>
    Shared ReadOnly L As IS2000_Library.LibFunctions = Start()

    ' As a program starts the library: paths from the registry, then the database connections.
    Shared Function Start() As IS2000_Library.LibFunctions
        Dim f As New IS2000_Library.LibFunctions
        f.init()
        For Each name In {"access", "hardware", "alarms", "events", "audits"}
            f.Init_CXN(name, 1)
        Next
        Db.Open(f.ReadSys2("OS", "Cxn_Access_Control"), "is2000", "is2000")
        f.Execute_DB_Hardware("replace into drivers (driver_id, computer_name) values (7, 'WS7')")
        f.Execute_DB_Hardware("replace into regions (address, region_id) values ('7.1', 1)")
        f.Execute_DB_Hardware("replace into controllers (address, driver_id, controller_address, physical_address, controller_type, poll, channel) values ('7.1', 7, 1, 1, 12000, 1, '10.0.0.5'), ('7.2', 7, 2, 2, 11004, 1, '')")
        Directory.CreateDirectory(f.RemotePath & "\Drivers\7\Commands")
        ' Old command files of driver 7 are cleared, so CommandFile's newest match comes from this
        ' run.
        For Each old In Directory.GetFiles(f.RemotePath & "\Drivers\7\Commands") : File.Delete(old) : Next
        ' States and Max_Regions are cleared, so Update_State and the repeated Write_Data below
        ' begin with no rows.
        f.Execute_DB_Hardware("delete from states where address like '7.1.%'")
        f.Execute_DB_Hardware("delete from states_ts where address like '7.1.%'")
        f.Execute_DB_Access("delete from global_settings where mField = 'Max_Regions'")
        f.Execute_DB_Access("delete from workstations_cmd where description = 'WS7'")
        Directory.CreateDirectory(f.RemotePath & "\Drivers\7\Status")
        Return f
    End Function

    Shared Function Q(sql As String) As String
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = Db
        rs.Open(sql)
        Q = If(rs.EOF, "", CStr(rs.Fields(0).Value))
        rs.Close()
    End Function

    ' The text of the newest command file of driver 7 whose name holds part.
    Shared Function CommandFile(part As String) As String
        Dim f = New DirectoryInfo(L.RemotePath & "\Drivers\7\Commands").GetFiles("*" & part & "*").OrderBy(Function(x) x.LastWriteTimeUtc).Last()
        Return File.ReadAllText(f.FullName)
    End Function

    ' The event file in RemotePath\Events that decrypts back to msg, waiting up to 5 s.
    Shared Function EventFileFor(msg As String) As String
        ' The loop makes 50 passes with 100 ms sleeps, so it waits about 5 s. A file matches only
        ' if its decrypted text equals msg exactly.
        For i = 1 To 50
            For Each f In Directory.GetFiles(L.RemotePath & "\Events")
                If L.xKeyShow(File.ReadAllText(f), "IMY") = msg Then Return f
            Next
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    <Fact> Sub Database_from_registry_with_dialect_rewrite()
        Assert.Equal(L.LocalPath & "\Data", L.RemotePath)
        Assert.Equal(4, L.SQL_Server)
        L.Write_Data("global_settings", 1, "Max_Regions", "5")
        L.Write_Data("global_settings", 1, "Max_Regions", "6")
        Assert.Equal("6", L.Read_Data("global_settings", 1, "Max_Regions"))
        Assert.Equal("1", Q("select count(*) from global_settings where mField = 'Max_Regions'"))
        L.Update_State("HS001", "7.1.H1")
        ' The text after "|" is stored as last_updated in states_ts.
        L.Update_State("TS002|2024-05-06 07:08:09", "7.1.T1")
        Assert.Equal("1", Q("select state from states where address = '7.1.H1'"))
        Assert.Equal("1 2024-05-06 07:08:09", Q("select concat(state, ' ', last_updated) from states_ts where address = '7.1.T1'"))
    End Sub

    <Fact> Sub Settings_in_registry_and_ini_files()
        L.WriteSys1("Test", "K1", "v1")
        L.WriteSys2("Test", "K2", "v2", 1)
        Assert.Equal("v1", L.ReadSys1("Test", "K1"))
        Assert.Equal("v2", L.ReadSys2("Test", "K2", 1))
        Dim ini = L.RemotePath & "\Drivers\t.ini"
        L.write_info("General", "Debug_Mode", "0", ini)
        L.write_info("General", "Name", "Front door", ini)
        Assert.Equal("Front door", L.read_info(ini, "General", "Name"))
        ' A key that is missing reads as "", not as Nothing.
        Assert.Equal("", L.read_info(ini, "General", "Missing"))
        ' Status file of controller 7.2 (type 11004): input 1 normal, input 2 in alarm.
        L.write_info("Status_Controllers", "Inputs", "1314", L.RemotePath & "\Drivers\7\Status\controller002")
        Assert.Equal(1, L.Get_Dev_Status("7.2.0.I01"))
        Assert.Equal(0, L.Get_Dev_Status("7.2.0.I02"))
    End Sub

    <Fact> Sub Events_and_alarms()
        L.Write_EventAlarm("ev-alarm-" & U, 0)
        Assert.EndsWith(".evn", EventFileFor("ev-alarm-" & U))
        L.Write_EventMan("ev-queued-" & U)
        Assert.EndsWith(".dsp", EventFileFor("ev-queued-" & U))
        ' The old row is removed so alarmcount starts fresh. The second Create_Alarm on the same
        ' address raises alarmcount to 2 instead of adding a row.
        L.Execute_DB_Access("delete from alarms where address = '7.1.0.I09'")
        L.Create_Alarm("7.1.0.I09", "Door 9", "IO001", "Input alarm", "Ann", "", "3")
        L.Create_Alarm("7.1.0.I09", "Door 9", "IO001", "Input alarm", "Ann", "", "3")
        Assert.Equal("Active 3 2", Q("select concat(status, ' ', priority, ' ', alarmcount) from alarms where address = '7.1.0.I09'"))
        ' EV103 is put into event_descriptions before Create_Event uses it. U goes into the name
        ' column, so Q finds this run's row.
        L.Execute_DB_Access("replace into event_descriptions (event_id, log_type) values ('EV103', 103)")
        L.Create_Event("7.1", "Lobby", "7.1.0.R1", "EV103", "Door forced", U, "x")
        Assert.Equal("Door forced", Q("select event_description from events where address = '7.1' and name = '" & U & "'"))
        L.Audit_Log(11011, 407, U, "u1", "c1")
        Assert.Equal("11011 u1 c1", Q("select concat(module_id, ' ', user, ' ', computername) from audits where data = '" & U & "'"))
    End Sub

    <Fact> Sub Controller_download_files()
        L.Execute_DB_Access("replace into holidays values (1, 1, '2030-12-25', 1, 3)")
        ' The holidays file starts with a "-1 0 0 0 0 0" line and then lists the 2030-12-25 row as
        ' year, month and day followed by its last two columns, 1 and 3.
        L.I_holidays("7.1")
        Assert.Equal("1104 0 1 -1 0 0 0 0 0" & vbCrLf & "1104 0 1 -1 2030 12 25 1 3" & vbCrLf, CommandFile("hol001_D.001"))
        L.Execute_DB_Access("replace into timeschedules (region_id, timeschedule_id, `interval`, begin_time, end_time, holiday, monday, friday) values (1, 2, 1, 830, 1700, 0, 1, 1)")
        L.I_Time("7.1")
        Assert.StartsWith("1103 0 1 2 2 12", CommandFile("time001_D.001"))
        L.Execute_DB_Access("delete from macros where controller_address = '7.1'")
        ' Macro 5 targets the controller itself with command 27 and the message 'Stop', and it
        ' shows up as "118 0 1 5 12 Stop".
        L.Execute_DB_Access("insert into macros (controller_address, macro_id, action_prefix, address, command, message) values ('7.1', 3, 0, '7.1.0.I5', 1, null), ('7.1', 5, 0, '7.1', 27, 'Stop')")
        L.I_macros("7.1")
        Assert.Contains("118 0 1 3 1 1 5 1" & vbCrLf, CommandFile("mac_D.001"))
        ' A stop-alarm step is written once.
        Assert.Single(CommandFile("mac_D.001").Split({vbCrLf}, StringSplitOptions.None), "118 0 1 5 12 Stop")
        L.Execute_DB_Access("delete from triggers where controller_address = '7.1'")
        L.Execute_DB_Access("insert into triggers (controller_address, trigger_id, event_id, source, time_schedule, macro_id) values ('7.1', 4, 'IO002', '7.1.0.I5', 2, 3)")
        L.I_Triggers("7.1")
        Assert.Contains("117 0 1 4 2 3 7 5 7 16 2 0 0 0 0 -1 -1 -1 -1", CommandFile("VM001_D.001"))
    End Sub

    <Fact> Sub Time_schedules_pass_over_a_polled_model_with_no_schedule_line()
        Try
            L.Execute_DB_Hardware("replace into regions (address, region_id) values ('7.4', 4)")
            L.Execute_DB_Hardware("replace into controllers (address, driver_id, controller_address, physical_address, controller_type, poll) values ('7.4', 7, 4, 4, 19100, 1)")
            L.Execute_DB_Access("replace into timeschedules (region_id, timeschedule_id, `interval`, begin_time, end_time, holiday, monday) values (4, 2, 1, 830, 1700, 0, 1)")
            ' I_Time runs in a task with a 20 s limit, so a call that never returns fails the test
            ' instead of hanging the run.
            Assert.True(Threading.Tasks.Task.Run(Sub() L.I_Time("7.4")).Wait(20000))
        Finally
            L.Execute_DB_Access("delete from timeschedules where region_id = 4")
            L.Execute_DB_Hardware("delete from controllers where address = '7.4'")
            L.Execute_DB_Hardware("delete from regions where address = '7.4'")
        End Try
    End Sub

    <Fact> Sub Holidays_of_one_region_stay_out_of_the_next()
        Try
            L.Execute_DB_Hardware("replace into regions (address, region_id) values ('7.3', 2)")
            L.Execute_DB_Hardware("replace into controllers (address, driver_id, controller_address, physical_address, controller_type, poll) values ('7.3', 7, 3, 3, 12000, 1)")
            L.Execute_DB_Access("replace into holidays values (1, 1, '2030-12-25', 1, 3), (2, 2, '2031-01-02', 0, 1)")
            ' Region 2 has only the 2031-01-02 holiday, so the file for controller 7.3 must not
            ' carry region 1's 2030-12-25.
            L.I_holidays("I")
            Assert.DoesNotContain("2030 12 25", CommandFile("hol003_D.003"))
        Finally
            L.Execute_DB_Hardware("delete from controllers where address = '7.3'")
            L.Execute_DB_Hardware("delete from regions where address = '7.3'")
            L.Execute_DB_Access("delete from holidays where region_id = 2")
        End Try
    End Sub

    <Fact> Sub Region_check_denies_when_the_query_fails()
        Assert.True(L.Region_Checker("7.1", 1))
        ' Renaming the table makes the region query fail. Finally renames it back so the other
        ' facts still find regions.
        L.Execute_DB_Hardware("rename table regions to regions_off")
        Try
            Assert.False(L.Region_Checker("7.1", 1))
        Finally
            L.Execute_DB_Hardware("rename table regions_off to regions")
        End Try
    End Sub

    <Fact> Sub Registry_groups_copied_with_their_types_when_a_hive_lacks_some()
        Dim cu = "HKEY_CURRENT_USER\SOFTWARE\Microsoft", lm = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft"
        ' The earlier values are saved, and Finally writes them back with If(old, ""), so a value
        ' that never existed comes back as "".
        Dim oldCu = Microsoft.Win32.Registry.GetValue(cu, "OEM_Index", Nothing), oldLm = Microsoft.Win32.Registry.GetValue(lm, "OEM_Index", Nothing)
        Try
            Microsoft.Win32.Registry.SetValue(cu, "OEM_Index", "0")
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JALBELIX Corporation\IS2000\ID_Badging", "Cards", 5, Microsoft.Win32.RegistryValueKind.DWord)
            L.IS2Unity()
            Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\JALBELIX Corporation\DraroNex\ID_Badging")
                ' After IS2Unity the copied "Cards" value must still be a DWord, not text.
                Assert.Equal(Microsoft.Win32.RegistryValueKind.DWord, k.GetValueKind("Cards"))
            End Using
        Finally
            Microsoft.Win32.Registry.SetValue(cu, "OEM_Index", If(oldCu, ""))
            Microsoft.Win32.Registry.SetValue(lm, "OEM_Index", If(oldLm, ""))
        End Try
    End Sub

    <Fact> Sub Commands_to_controllers_and_drivers()
        L.Execute_DB_Hardware("delete from controller_commands where address = '7.x'")
        L.CMD_Controllers("7.1", 0, 1)
        L.CMD_Controllers("7.1", 1)
        L.CMD_Controllers("7.1", 1)
        Assert.Equal("301 001|207 001 10.0.0.5|318 001 001", Q("select group_concat(cmd order by id separator '|') from controller_commands where address = '7.x'"))
        L.CMD_Drivers(0, 7, "WS7")
        Assert.Equal("ss:7", Q("select command from workstations_cmd where description = 'WS7'"))
    End Sub

    <Fact> Sub Key_resources_and_photo()
        L.Write_RKSN("0123456789ABCDEF")
        ' The stored rksn differs from the plain text, yet Read_RKSN returns the original.
        Assert.NotEqual("0123456789ABCDEF", Q("select rksn from db_ver"))
        Assert.Equal("0123456789ABCDEF", L.Read_RKSN())
        ' Key 4071 shares the prefix 407, so the lookups must match whole keys: 407 gives "Reset",
        ' and 40 has no key and gives "".
        File.WriteAllText(L.LocalPath & "/xtest.res", "[Resource]" & vbCrLf & "407=Reset" & vbCrLf & "4071=Other" & vbCrLf, Text.Encoding.Unicode)
        L.Resource_Language = "xtest"
        Assert.Equal("Reset", L.Resource_Str(407))
        Assert.Equal("", L.Resource_Str(40))
        Dim jpg As Byte() = {&HFF, &HD8, &HFF, 1, 2, 3}
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = Db
        rs.Open("select * from personnel_photos where file = 'p7.jpg'")
        ' A row is added only when none exists, and the blob is set either way.
        If rs.EOF Then rs.AddNew() : rs.Fields("file").Value = "p7.jpg"
        rs.Fields("blobdata").Value = jpg
        rs.Update()
        Directory.CreateDirectory(L.LocalPath & "\Data\Graphics\Photos")
        ' The photo file is deleted first, so the assertion proves LoadPictureFromDB wrote it.
        File.Delete(L.LocalPath & "\Data\Graphics\Photos\p7.jpg")
        L.LoadPictureFromDB("p7.jpg")
        Assert.Equal(jpg, File.ReadAllBytes(L.LocalPath & "\Data\Graphics\Photos\p7.jpg"))
    End Sub

    <Fact> Sub Web_file_that_is_missing_reads_as_empty()
        Dim t = Threading.Tasks.Task.Run(Function() L.Web_X(L.RemotePath & "\no-such-page.htm"))
        Assert.True(t.Wait(10000))
        Assert.Equal("", t.Result)
    End Sub

    <Fact> Sub TSQL_quotes_names_past_position_32767()
        Dim O As New IS2000_Library.LibFunctions
        Try
            O.SQL_Server = 2
            ' 33000 dashes push the text after the literal past position 32767. There, dialect 2
            ' must still quote the name as "Name".
            Dim t = Threading.Tasks.Task.Run(Function() CStr(O.TSQL("select name from t where x = '" & New String("-"c, 33000) & "' or name = 'b'")))
            Assert.True(t.Wait(20000))
            Assert.EndsWith("' or ""Name"" = 'b'", t.Result)
        Finally
            ' O is its own instance, and its dialect is set back to L's.
            O.SQL_Server = L.SQL_Server
        End Try
    End Sub

    <Fact> Sub Oracle_date_rewrite_ends_on_a_slash_that_is_no_date()
        Try
            L.SQL_Server = 2
            ' The test only checks that rewriting the text 'Door 1/2' in dialect 2 finishes within
            ' 20 s.
            Assert.True(Threading.Tasks.Task.Run(Function() L.Read_Data("global_settings", 30, "Door 1/2")).Wait(20000))
        Finally
            L.SQL_Server = 4
        End Try
    End Sub

    <Fact> Sub Oracle_date_rewrite_leaves_a_slashed_text_that_is_no_date()
        Try
            L.SQL_Server = 2
            ' IS2Props_TSQL is fetched by name through reflection and called with no instance. The
            ' loop checks that it and L.TSQL give the same rewrite.
            Dim g = GetType(IS2000_Library.LibFunctions).Assembly.GetType("IS2000_Library.is2_global").GetMethod("IS2Props_TSQL")
            For Each s In {CStr(L.TSQL("update t set v = 'N/A' where w = '1/5/2020'")), CStr(g.Invoke(Nothing, {"update t set v = 'N/A' where w = '1/5/2020'"}))}
                ' '1/5/2020' becomes To_Date with month and day padded to two digits, while 'N/A'
                ' stays as it is.
                Assert.Equal("update t set v = 'N/A' where w = To_Date('01-05-2020','MM-DD-YYYY')", s)
            Next
        Finally
            L.SQL_Server = 4
        End Try
    End Sub

    <Fact> Sub Import_text_without_end_marker_or_bar()
        Assert.Equal("|a_b_c", L.XML_Str("Name", "aEOMb|c", 0))
    End Sub

    <Fact> Sub TSQL_for_MariaDB()
        ' For MariaDB, "top 5" becomes a trailing "Limit 5", brackets and [dbo]. are dropped,
        ' interval gets backquotes, and a backslash inside a literal is doubled.
        Assert.Equal("SELECT name,`interval` from alarms where a = 'x\\y' order by id Limit 5", L.TSQL("select top 5 [name],[interval] from [dbo].[alarms] where a = 'x\y' order by id"))
        Assert.Equal("update t set a = 'x\\y'", L.TSQL("update t set a = 'x\y'"))
        ' A yyyymmdd date followed by a time gets dashes, while a bare '20261215' stays unchanged.
        Assert.Equal("update t set d = '2026-12-15 17:34:40', e = '20261215'", L.TSQL("update t set d = '20261215 17:34:40', e = '20261215'"))
    End Sub
End Class
