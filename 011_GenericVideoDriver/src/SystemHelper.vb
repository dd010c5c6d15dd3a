' Shared helpers and global state for the video driver, working from folders, database connections
' and mode flags held in DriverState. Verify_License reads the license string into serial_num and
' Features.CctvLevel, so it must run before either is read. Chk_Time and GetFirstFaultyDevice
' query through DriverState.DB_Access and DB_Hardware, which must already be open.
' ConvertToAccessSql rewrites SQL text only when DriverState.SQL_Server is 2, and the
' Read_Config/Write_Config pair uses INI files under the Drivers folder. The module ends with
' kernel32/user32 declarations and the structures they take by reference.
Imports ADODB
Imports IS2000_Library
Imports ISVideoInterface

Module SystemHelper
    ''' <summary>
    ''' Single shared LibFunctions instance used by every helper here for license reads, TSQL query
    ''' wrapping and INI reads.
    ''' </summary>
    Public IS2_Lib As New LibFunctions
    ''' <summary>
    ''' serial_num is filled by Verify_License from the first colon-separated field of the license
    ''' string.
    ''' </summary>
    Public serial_num, reg_code As String
    Public Time_Reset() As Boolean
    Public Elevator_Reset() As Boolean
    Public Macro_Done() As Boolean
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public Status_Timer As Short
    Public ComputerName As String
    Public Display_MCS As Boolean
    ''' <summary>
    ''' Starts at -1 rather than 0.
    ''' </summary>
    Public HW_Refresh_Timer As Double = -1
    Public ReaderCount As Short
    ''' <summary>
    ''' Verify_License resets CctvLevel to 0 and then sets it from the license string; no other
    ''' member here writes Features.
    ''' </summary>
    Public Features As Feature_Code

    ''' <summary>
    ''' Leaves exactly one .alm file in the info folder: it deletes every existing .alm file, then
    ''' writes R&lt;utag&gt;.alm holding the single line "I". On Error Resume Next lets the write go
    ''' ahead even when Kill finds no matching files and raises an error.
    ''' </summary>
    Sub Alarm_Refresh_ALM()
        On Error Resume Next
        Kill(DriverState.RemotePath & "\info\*.alm")
        Dim na As Short = FreeFile()
        ' FreeFile gives an unused file number, so this handle cannot clash with files opened
        ' elsewhere through the VB file functions.
        FileOpen(na, DriverState.RemotePath & "\info\R" & DriverState.utag & ".alm", OpenMode.Output)
        PrintLine(na, "I")
        FileClose(na)
    End Sub

    ''' <summary>
    ''' Blocks the calling thread for at least dblSecs seconds. It computes an end time from Now and
    ''' sleeps in 100 ms steps until Now passes it, so the real wait can run up to about 100 ms past
    ''' the request. A value of zero or less still sleeps once if the first check passes.
    ''' </summary>
    Function Wait(ByVal dblSecs As Double)
        Dim sngStartTime As DateTime
        Dim sngEndTime As DateTime

        sngStartTime = Now
        sngStartTime.AddSeconds(1 / 86400)

        sngStartTime = Now
        sngStartTime = sngStartTime.AddSeconds(1 / 86400)
        sngEndTime = sngStartTime.AddSeconds(dblSecs)

        ' Uses <= so the loop also runs in the instant the clock equals the end time.
        Do While Now() <= sngEndTime
            System.Threading.Thread.Sleep(100)
        Loop
    End Function
    ''' <summary>
    ''' Turns every apostrophe into a backtick. The result holds no single quote, so it cannot close
    ''' a quoted literal when it is joined into SQL text.
    ''' </summary>
    Function Clean_Str(ByVal m As String) As String
        Return Replace(m, "'", "`")
    End Function

    ''' <summary>
    ''' Reverses a string one character at a time by putting each character in front of what has
    ''' been built so far: "abc" builds "a", "ba", "cba". An empty string returns "".
    ''' </summary>
    Function Flipper(ByVal f As String) As String
        Dim fcnt As Integer
        Dim fx As String = ""
        For fcnt = 1 To Len(f)
            fx = Mid(f, fcnt, 1) & fx
        Next
        Return fx
    End Function

    ''' <summary>
    ''' Takes the license string from IS2_Lib.Read_RKSN and splits it on ":". Field 0 becomes
    ''' serial_num, and field 5 becomes Features.CctvLevel, but only when there are at least eight
    ''' fields. With no colon, or an empty string, serial_num keeps its old value and CctvLevel
    ''' stays 0.
    ''' </summary>
    Sub Verify_License()
        On Error Resume Next
        Dim A As String = ""
        Dim B As String = ""
        Dim nv As String = ""
        Dim lic_str As String = ""
        Dim z As Short
        lic_str = IS2_Lib.Read_RKSN
        ' Cleared first so that a short or missing license string always leaves the level at 0.
        Features.CctvLevel = 0
        z = InStr(lic_str, ":")
        If lic_str <> "" And z > 0 Then
            Dim ax As String() = Split(lic_str, ":")
            serial_num = ax(0)
            z = UBound(ax)
            ' UBound is the last index, so a value above 6 means eight or more fields. For
            ' "S:a:b:c:d:2:e:f", UBound is 7, so the level becomes 2.
            If z > 6 Then
                ' The "0" prefix makes an empty field read as 0, and Val stops at the first
                ' non-digit, so "3x" gives 3.
                Features.CctvLevel = Val("0" & ax(5))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the current time falls inside any interval of time schedule t for today.
    ''' If today is a holiday, the Holiday column is used instead of the weekday column. Errors go
    ''' to L1, which reports them and resumes at the next statement, so a failed step can still
    ''' leave the result False.
    ''' </summary>
    Function Chk_Time(ByVal t As Short) As Boolean
        On Error GoTo L1
        Dim cday As String = ""
        Dim begin_time As String = ""
        Dim end_time As String = ""
        Dim d1 As String = ""
        Dim today As Short 'DayOfWeek value for today
        Dim dur, i As Short
        Dim hld As String = ""
        Chk_Time = False
        ' DayOfWeek counts Sunday as 0, so adding 1 gives 1 (Sunday) to 7 (Saturday), matching the
        ' Select Case below. The value 8 is kept for holidays.
        today = Now.DayOfWeek + 1

        Dim rs2 As Recordset
        rs2 = New Recordset
        rs2.ActiveConnection = DriverState.DB_Access
        rs2.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs2.LockType = LockTypeEnum.adLockOptimistic
        rs2.CursorLocation = CursorLocationEnum.adUseClient

        ' Only holidays with a positive duration are read. Each one covers holiday_date plus the
        ' following duration-1 days; a duration of 3 covers the start day and the two days after
        ' it.
        rs2.Open(IS2_Lib.TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0"))
        ' gbl_errnum is cleared before the loop, and db_err_proc runs on each row. When it returns
        ' True the recordset is closed and the function returns False, since nothing has set the
        ' result yet.
        DriverState.gbl_errnum = 0
        Do Until rs2.EOF
            If DriverState.db_err_proc() = True Then rs2.Close() : Return Chk_Time
            dur = rs2.Fields("holiday_duration").Value
            For i = 0 To dur - 1
                ' Compares whole days as MM/dd/yyyy text, so the time of day in holiday_date or
                ' Now has no effect on the match.
                hld = DateAdd("d", i, rs2.Fields("holiday_date").Value).ToString("MM/dd/yyyy")
                If hld = Now.ToString("MM/dd/yyyy") Then
                    today = 8
                    ' Leaves both loops at the first match without MoveNext. The recordset is
                    ' closed at the label just as it is after a normal end of rows.
                    GoTo IS_HOLIDAY
                End If
            Next
            rs2.MoveNext()
        Loop
IS_HOLIDAY:
        rs2.Close()
        ' The day name doubles as the column name in the next query, so these strings must match
        ' the timeschedules column names exactly, Holiday included.
        Select Case today
            Case 1
                cday = "Sunday"
            Case 2
                cday = "Monday"
            Case 3
                cday = "Tuesday"
            Case 4
                cday = "Wednesday"
            Case 5
                cday = "Thursday"
            Case 6
                cday = "Friday"
            Case 7
                cday = "Saturday"
            Case 8
                cday = "Holiday"
        End Select


        rs2 = New Recordset
        rs2.ActiveConnection = DriverState.DB_Access
        rs2.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs2.LockType = LockTypeEnum.adLockOptimistic
        rs2.CursorLocation = CursorLocationEnum.adUseClient

        ' Selects the rows of schedule t flagged 1 for today's column. Rows come in interval
        ' order, and the first one that contains the current time ends the search.
        rs2.Open(IS2_Lib.TSQL("select * from timeschedules where timeschedule_id = " & CStr(t) & " and " & cday & " = 1 order by [interval]"))
        Chk_Time = False
        ' HHmm as text, so 09:15 becomes "0915", which Val reads as 915 and compares numerically
        ' with the stored begin and end times.
        d1 = Now.ToString("HHmm")
        DriverState.gbl_errnum = 0
        Do Until rs2.EOF
            If DriverState.db_err_proc() = True Then rs2.Close() : Return Chk_Time
            begin_time = "" & rs2.Fields("begin_time").Value
            end_time = "" & rs2.Fields("end_time").Value
            ' Both ends are inclusive. With begin 0800 and end 1730, a current time of 0915 gives
            ' 800 <= 915 <= 1730, which is True. Empty times read as 0 because of the "0" prefix.
            ' A row whose begin is later than its end matches no time.
            If Val("0" & begin_time) <= Val("0" & d1) And Val("0" & d1) <= Val("0" & end_time) Then
                Chk_Time = True
                Exit Do
            End If
            rs2.MoveNext()
        Loop
        rs2.Close()
        Exit Function
' Records the error name, shows the message through show_err, and Resume Next continues with the
' statement after the one that failed.
L1:
        DriverState.errName = "err_Chk_Time"
        DriverState.show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the description of the first input device in group gi, under controller cnr, whose
    ''' status from get_dev_status is 1. Any other status is skipped. It returns "" when none
    ''' matches or when the driver runs standalone.
    ''' </summary>
    Function GetFirstFaultyDevice(ByVal cnr As String, ByVal gi As Short) As String
        On Error GoTo L1
        Dim rs As Recordset
        Dim str As String = ""
        Dim adr As String = ""
        GetFirstFaultyDevice = ""
        ' In standalone mode the hardware database is not queried at all.
        If DriverState.StandAlone_Mode <> 0 Then Exit Function
        rs = New Recordset
        rs.ActiveConnection = DriverState.DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient

        ' The pattern cnr + ".%" matches addresses that begin with the controller number followed
        ' by a dot, so cnr "5" matches "5.1.2" but not "51.2". Apostrophes in cnr are doubled so
        ' they stay inside the quoted literal. device_address must start with "I".
        rs.Open(IS2_Lib.TSQL("select address,description from devices where group_id = " & gi & " and address like '" & Replace(cnr, "'", "''") & ".%' and device_address like 'I%'"))
        str = ""
        DriverState.gbl_errnum = 0
        Do Until rs.EOF
            If DriverState.db_err_proc() = True Then rs.Close() : Return GetFirstFaultyDevice
            adr = ""
            adr = rs.Fields("address").Value
            ' An empty address ends the scan early, and the result is whatever has been found up
            ' to that point.
            If adr = "" Then Exit Do
            ' Only status 1 selects a device. Cases 0 and 2 to 7, and any other value, move on to
            ' the next row.
            Select Case get_dev_status(adr)
                Case 0
                Case 1
                    str = "" & rs.Fields("description").Value
                    Exit Do
                Case 2 To 7
            End Select
            rs.MoveNext()
        Loop
        rs.Close()
        GetFirstFaultyDevice = str
        Exit Function
L1:
        DriverState.errName = "err_PT_Chk"
        DriverState.show_err(DriverState.errName & ":  " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Splits a dotted device address of the form a.b.c&lt;letter&gt;nnn. s becomes the second
    ''' segment padded to three digits, a3 the third segment, c the single character after the third
    ''' dot, and a4 up to three characters after that character. For "1.2.3.I005": s = "002", a3 =
    ''' 3, c = "I", a4 = 5. Parse errors are reported through show_err, and execution resumes at the
    ''' next line.
    ''' </summary>
    Public Function get_dev_status(ByVal adr As String) As Short
        On Error GoTo L0
        Dim s As String = ""
        Dim a1, a2, a3, a4 As Short
        Dim c As String = ""

        a1 = InStr(adr, ".")
        a2 = InStr(a1 + 1, adr, ".")
        s = Right("000" & Mid(adr, a1 + 1, a2 - (a1 + 1)), 3)
        a1 = a2
        a2 = InStr(a1 + 1, adr, ".")
        a3 = Val(Mid(adr, a1 + 1, a2 - (a1 + 1)))
        ' a2 + 2 skips the dot and the one-character type letter that c takes on the next line.
        a4 = Val(Mid(adr, a2 + 2, 3))
        c = Mid(adr, a2 + 1, 1)
        Exit Function
L0:
        DriverState.errName = "err_get_dev_status"
        DriverState.show_err(DriverState.errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Turns a count of seconds since midnight on 1 January 1970, local time, into display text.
    ''' Each second is 10,000,000 ticks, so e_sec = 90 lands at 00:01:30 on that day before any
    ''' offset is applied.
    ''' </summary>
    Public Function LongToDTS(ByVal e_sec As Long, Optional ByVal lt As Integer = 0) As String
        On Error Resume Next
        Dim epoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)
        Dim ticks As Long
        ' No offset is applied when ZULU_Time is 0, or when the caller passes lt = 3, whatever the
        ' ZULU setting.
        If DriverState.ZULU_Time = 0 Or lt = 3 Then
            ticks = e_sec * 10000000 + epoch.Ticks
        Else
            ' GmtOffset is taken in seconds and converted to ticks. With an offset of 3600, e_sec
            ' = 3600 gives midnight of the epoch day.
            ticks = e_sec * 10000000 + epoch.Ticks - CLng(DriverState.GmtOffset * 10000000)
        End If
        Dim d As Date = New Date(ticks, DateTimeKind.Local)

        ' In networked mode the text uses a day-name layout with the year last. In standalone mode
        ' it uses month/day/year with a 24-hour time.
        If DriverState.StandAlone_Mode = 0 Then
            Return Trim(d.ToString("ddd MMM dd HH:mm:ss yyyy"))
        Else
            Return Trim(d.ToString("MM/dd/yyyy HH:mm:ss"))
        End If

    End Function

    ''' <summary>
    ''' Returns SQL unchanged unless SQL_Server is 2. In that case it strips square brackets, turns
    ''' DISTINCTROW into DISTINCT, rewrites quoted M/D/YYYY literals as To_Date calls, and wraps
    ''' every known column name found as a whole word in double quotes, using the casing from the
    ''' DATA table. For example, select id, name from t becomes select "ID", "Name" from t.
    ''' </summary>
    Function ConvertToAccessSql(ByVal SQL As String)
        On Error GoTo L2
        Dim x As Integer
        Dim y As Integer
        Dim c1 As String
        Dim DATA() As String
        ConvertToAccessSql = SQL
        If DriverState.SQL_Server = 2 Then
            ' Slot 0 is left empty and slots 1 to 513 hold column names, which are the only ones
            ' the later loop reads. Names repeat across slots, and a repeat does no harm because
            ' names already quoted are skipped.
            ReDim DATA(0 To 520)
            DATA(1) = "ID" : DATA(2) = "Module" : DATA(3) = "Feature" : DATA(4) = "Message"
            DATA(5) = "ID" : DATA(6) = "Description" : DATA(7) = "Region"
            DATA(8) = "ID" : DATA(9) = "Name" : DATA(10) = "Home_Phone_Number" : DATA(11) = "Work_Phone_Number" : DATA(12) = "Pager_Number"
            DATA(13) = "Pager_Information" : DATA(14) = "E_Mail_Address" : DATA(15) = "Address1" : DATA(16) = "Address2"
            DATA(17) = "Address3" : DATA(18) = "Address4" : DATA(19) = "Region" : DATA(20) = "Ver"
            DATA(21) = "ID" : DATA(22) = "Description" : DATA(23) = "Region"
            DATA(24) = "ID" : DATA(25) = "Event_ID" : DATA(26) = "Description" : DATA(27) = "Log_Type" : DATA(28) = "Triggerred"
            DATA(29) = "Alarm_MM" : DATA(30) = "Alarm_Message" : DATA(31) = "RouteID"
            DATA(32) = "ID" : DATA(33) = "Holiday_ID" : DATA(34) = "Holiday_Date" : DATA(35) = "Description" : DATA(36) = "Holiday_Duration"
            DATA(37) = "Holiday_Type" : DATA(38) = "Region_ID"
            DATA(39) = "ID" : DATA(40) = "Card_Number" : DATA(41) = "Re_Issue_Code" : DATA(42) = "Hot_Stamp_Number" : DATA(43) = "Last_Name"
            DATA(44) = "First_Name" : DATA(45) = "Activate_Date" : DATA(46) = "De_Activate_Date" : DATA(47) = "Access_Level1" : DATA(48) = "Access_Level2"
            DATA(49) = "Access_Level3" : DATA(50) = "Access_Level4" : DATA(51) = "Access_Level5" : DATA(52) = "Access_Level6" : DATA(53) = "Card_Type"
            DATA(54) = "Trigger_Code" : DATA(55) = "PIN" : DATA(56) = "Bar_Code" : DATA(57) = "Modified_Date" : DATA(58) = "Modified_By"
            DATA(59) = "Company" : DATA(60) = "Department" : DATA(61) = "Title" : DATA(62) = "Employee_Number" : DATA(63) = "Photo"
            DATA(64) = "Signature" : DATA(65) = "DOB" : DATA(66) = "DOH" : DATA(67) = "Work_Number" : DATA(68) = "Home_Number"
            DATA(69) = "Address1" : DATA(70) = "Address2" : DATA(71) = "E_Mail" : DATA(72) = "Vacation_Start_Date" : DATA(73) = "Vacation_Stop_Date"
            DATA(74) = "Temp_Start_Date" : DATA(75) = "Temp_Stop_Date" : DATA(76) = "Region" : DATA(77) = "Last_Used" : DATA(78) = "User_Flag" : DATA(79) = "Use_Limit"
            DATA(80) = "Custom1" : DATA(81) = "Custom2" : DATA(82) = "Custom3" : DATA(83) = "Custom4" : DATA(84) = "Custom5"
            DATA(85) = "Custom6" : DATA(86) = "Custom7" : DATA(87) = "Custom8" : DATA(88) = "Custom9" : DATA(89) = "Custom10"
            DATA(90) = "Custom11" : DATA(91) = "Custom12" : DATA(92) = "Custom13" : DATA(93) = "Custom14" : DATA(94) = "Custom15"
            DATA(95) = "Custom16" : DATA(96) = "Custom17" : DATA(97) = "Custom18" : DATA(98) = "Custom19" : DATA(99) = "Custom20"
            DATA(100) = "Custom21" : DATA(101) = "Custom22" : DATA(102) = "Custom23" : DATA(103) = "Custom24" : DATA(104) = "Custom25"
            DATA(105) = "Custom26" : DATA(106) = "Custom27" : DATA(107) = "Custom28" : DATA(108) = "Custom29" : DATA(109) = "Custom30"
            DATA(110) = "Custom31" : DATA(111) = "Custom32" : DATA(112) = "Custom33" : DATA(113) = "Custom34" : DATA(114) = "Custom35"
            DATA(115) = "Custom36" : DATA(116) = "Custom37" : DATA(117) = "Custom38" : DATA(118) = "Custom39" : DATA(119) = "Custom40"
            DATA(120) = "Custom41" : DATA(121) = "Custom42" : DATA(122) = "Custom43" : DATA(123) = "Custom44" : DATA(124) = "Custom45"
            DATA(125) = "Custom46" : DATA(126) = "Custom47" : DATA(127) = "Custom48" : DATA(128) = "Custom49" : DATA(129) = "Custom50" : DATA(130) = "Facility_Code_Flag" : DATA(131) = "Facility_Code"
            DATA(132) = "Card_Number2" : DATA(133) = "P_I_N" : DATA(134) = "Badge_Type" : DATA(135) = "Last_Printed"
            DATA(136) = "SSN" : DATA(137) = "Middle_Initial" : DATA(138) = "Record_Number"
            DATA(139) = "ACR1" : DATA(140) = "ACR2" : DATA(141) = "Time_Schedule1" : DATA(142) = "Time_Schedule2" : DATA(143) = "Guard_Tour" : DATA(144) = "Biometric"
            DATA(145) = "Record_ID" : DATA(146) = "Region"
            DATA(147) = "Record_Number" : DATA(148) = "ACL1" : DATA(149) = "ACL2" : DATA(150) = "ACL3" : DATA(151) = "ACL4" : DATA(152) = "ACL5" : DATA(153) = "ACL6"
            DATA(154) = "ACR1" : DATA(155) = "ACR2" : DATA(156) = "Time_Schedule1" : DATA(157) = "Time_Schedule2"
            DATA(158) = "ACL7" : DATA(159) = "ACL8" : DATA(160) = "ACL9" : DATA(161) = "ACL10" : DATA(162) = "ACL11" : DATA(163) = "ACL12" : DATA(164) = "ACL13" : DATA(165) = "ACL14" : DATA(166) = "ACL15" : DATA(167) = "ACL16" : DATA(168) = "ACL17" : DATA(169) = "ACL18"
            DATA(170) = "ACL19" : DATA(171) = "ACL20" : DATA(172) = "ACL21" : DATA(173) = "ACL22" : DATA(174) = "ACL23" : DATA(175) = "ACL24" : DATA(176) = "ACL25" : DATA(177) = "ACL26" : DATA(178) = "ACL27" : DATA(179) = "ACL28" : DATA(180) = "ACL29" : DATA(181) = "ACL30"

            DATA(182) = "ID" : DATA(183) = "TimeSchedule_ID" : DATA(184) = "Description" : DATA(185) = "TS_ID" : DATA(186) = "Region_ID"

            DATA(187) = "ID" : DATA(188) = "TimeSchedule_ID" : DATA(189) = "Interval" : DATA(190) = "Begin_Time" : DATA(191) = "End_Time" : DATA(192) = "Monitor_Point_Group_ID" : DATA(193) = "Control_Point_Group_ID" : DATA(194) = "Reader_Group_ID" : DATA(195) = "Monday" : DATA(196) = "Tuesday" : DATA(197) = "Wednesday" : DATA(198) = "Thursday" : DATA(199) = "Friday" : DATA(200) = "Saturday" : DATA(201) = "Sunday" : DATA(202) = "Holiday" : DATA(203) = "Region_ID"

            DATA(204) = "ID" : DATA(205) = "Description" : DATA(206) = "ACL_ID" : DATA(207) = "ACRG_ID" : DATA(208) = "Time_Schedule" : DATA(209) = "Device_Address" : DATA(210) = "Floor_Group_ID" : DATA(211) = "Region_ID"
            DATA(212) = "ACL_ID" : DATA(213) = "Description" : DATA(214) = "Region_ID"
            DATA(215) = "ACRG_ID" : DATA(216) = "Device_Address" : DATA(217) = "Region_ID"
            DATA(218) = "ACRG_ID" : DATA(219) = "Description" : DATA(220) = "Region_ID"
            DATA(221) = "Controller_Address" : DATA(222) = "Area_Number" : DATA(223) = "Description" : DATA(224) = "Multi_Occupancy" : DATA(225) = "Access_Control" : DATA(226) = "Occupancy_Control" : DATA(227) = "Occupancy_Count"
            DATA(228) = "Maximum_Occupancy" : DATA(229) = "Occ_Up" : DATA(230) = "Occ_Down"
            DATA(231) = "Address" : DATA(232) = "MSG" : DATA(233) = "Send"
            DATA(234) = "ID" : DATA(235) = "Driver_ID" : DATA(236) = "Channel" : DATA(237) = "Type" : DATA(238) = "Port" : DATA(239) = "Baud_Rate" : DATA(240) = "Time_Out" : DATA(241) = "Retry" : DATA(242) = "Modem_Name" : DATA(243) = "Port2" : DATA(244) = "Port_Type" : DATA(245) = "Baud_Rate2" : DATA(246) = "Phone_Number" : DATA(247) = "Dial_Time1" : DATA(248) = "Dial_Time2" : DATA(249) = "ON_Time" : DATA(250) = "Description" : DATA(251) = "Site"
            DATA(252) = "ID" : DATA(253) = "Driver_ID" : DATA(254) = "Address" : DATA(255) = "Controller_Address" : DATA(256) = "Physical_Address"

            DATA(257) = "Controller_Type" : DATA(258) = "Description" : DATA(259) = "Baud_Rate" : DATA(260) = "Channel" : DATA(261) = "Card_Format1" : DATA(262) = "Card_Format2"

            DATA(263) = "Card_Format3" : DATA(264) = "Card_Format4" : DATA(265) = "Card_Format5" : DATA(266) = "Card_Format6" : DATA(267) = "Card_Format7" : DATA(268) = "Card_Format8" : DATA(269) = "Connection_Type" : DATA(270) = "Retry_Count" : DATA(271) = "Poll_Delay" : DATA(272) = "Password"
            DATA(273) = "EC_1_Name" : DATA(274) = "EC_1_Physical_Address" : DATA(275) = "EC_1_IP_Address" : DATA(276) = "EC_1_Subnet_Mask" : DATA(277) = "EC_1_Default_Gateway" : DATA(278) = "EC_1_Baud_Rate"
            DATA(279) = "Max_Time_Schedules" : DATA(280) = "Max_Holidays" : DATA(281) = "Max_Cards" : DATA(282) = "GMT_Offset" : DATA(283) = "Daylight_Saving" : DATA(284) = "Poll" : DATA(285) = "Auto_Disconnect_Time" : DATA(286) = "Model" : DATA(287) = "Max_Events" : DATA(288) = "Max_PIN_Digits" : DATA(289) = "Site" : DATA(290) = "Area1" : DATA(291) = "Area2" : DATA(292) = "Area3" : DATA(293) = "Area4" : DATA(294) = "Area5" : DATA(295) = "Area6" : DATA(296) = "Area7" : DATA(297) = "Broadcast"
            DATA(298) = "Max_Bio_Records" : DATA(299) = "Bio_Record_Type" : DATA(300) = "Bio_Flags" : DATA(301) = "Bio_Default_Min_Score" : DATA(302) = "Bio_Min_Score" : DATA(303) = "Bio_Template_Size"
            DATA(304) = "ID" : DATA(305) = "Driver" : DATA(306) = "Controller" : DATA(307) = "Begin_Year" : DATA(308) = "Begin_Month" : DATA(309) = "Begin_Day" : DATA(310) = "Begin_Hour" : DATA(311) = "Begin_Minute" : DATA(312) = "Begin_Second" : DATA(313) = "End_Year" : DATA(314) = "End_Month" : DATA(315) = "End_Day" : DATA(316) = "End_Hour" : DATA(317) = "End_Minute" : DATA(318) = "End_Second"
            DATA(319) = "ID" : DATA(320) = "Address" : DATA(321) = "Sub_Controller_Address" : DATA(322) = "Device_Address" : DATA(323) = "Device" : DATA(324) = "Device_Type" : DATA(325) = "Group_ID" : DATA(326) = "Status" : DATA(327) = "Description" : DATA(328) = "Alarm_MM" : DATA(329) = "Alarm_Message" : DATA(330) = "Ack_MM" : DATA(331) = "Ack_Message" : DATA(332) = "Priority" : DATA(333) = "Contact" : DATA(334) = "Graphic" : DATA(335) = "X" : DATA(336) = "Y" : DATA(337) = "Layer" : DATA(338) = "Size" : DATA(339) = "Time_Schedule" : DATA(340) = "Logging" : DATA(341) = "Shunt_Time"
            DATA(342) = "Abort_Delay_Time" : DATA(343) = "Debounce_Time" : DATA(344) = "Input_Supervision" : DATA(345) = "Hold_Time" : DATA(346) = "Momentary_Time" : DATA(347) = "Default_Relay_State" : DATA(348) = "Anti_Passback" : DATA(349) = "APB_In_Area" : DATA(350) = "APB_Out_Area" : DATA(351) = "APB_Delay" : DATA(352) = "LED_Configuration" : DATA(353) = "Default_Reader_Mode" : DATA(354) = "Offline_Reader_Mode" : DATA(355) = "Override_Reader_Mode" : DATA(356) = "Reader_Functions"
            DATA(357) = "Door_Strike_Sub_Controller" : DATA(358) = "Door_Strike_Address" : DATA(359) = "Door_Strike_Mode" : DATA(360) = "Door_Contact_Sub_Controller" : DATA(361) = "Door_Contact_Address" : DATA(362) = "REX1_Sub_Controller" : DATA(363) = "REX1_Address" : DATA(364) = "REX2_Sub_Controller" : DATA(365) = "REX2_Address" : DATA(366) = "Pre_Alarm_Time" : DATA(367) = "ADA_Strike_Time" : DATA(368) = "ADA_Held_Time" : DATA(369) = "Reader_Settings" : DATA(370) = "Notify" : DATA(371) = "_Bypass" : DATA(372) = "Latch_Mode" : DATA(373) = "Entry_Delay" : DATA(374) = "Exit_Delay" : DATA(375) = "Enabled" : DATA(376) = "Event_Type" : DATA(377) = "Event_Source" : DATA(378) = "Elevator_Flags"
            DATA(379) = "Alarm_Area_Config"
            DATA(380) = "LPD_Flag" : DATA(381) = "LPD_Limit" : DATA(382) = "LPD_Time"
            DATA(383) = "ID" : DATA(384) = "Driver_ID" : DATA(385) = "Driver_Type" : DATA(386) = "Computer_Name" : DATA(387) = "Description" : DATA(388) = "Max_Controllers" : DATA(389) = "Max_Channels" : DATA(390) = "Debug_Mode" : DATA(391) = "Max_Log_File_Size" : DATA(392) = "Max_Time_Schedules" : DATA(393) = "Max_Holidays"
            DATA(394) = "Elevator_Floor_ID" : DATA(395) = "Description" : DATA(396) = "Region_ID"
            DATA(397) = "Floor_Group_ID" : DATA(398) = "Description" : DATA(399) = "Region_ID"
            DATA(400) = "Floor_Group_ID" : DATA(401) = "Floor_Address" : DATA(402) = "TimeSchedule" : DATA(403) = "Region_ID"
            DATA(404) = "Device_Address"

            DATA(405) = "Guard_Tour_ID" : DATA(406) = "Description" : DATA(407) = "Region_ID"

            DATA(408) = "Guard_Tour_ID" : DATA(409) = "Region_ID" : DATA(410) = "Address" : DATA(411) = "Status" : DATA(412) = "Time_Interval"

            DATA(413) = "ID" : DATA(414) = "Macro_ID" : DATA(415) = "Controller_Address" : DATA(416) = "Description"

            DATA(417) = "ID" : DATA(418) = "Macro_ID" : DATA(419) = "Controller_Address" : DATA(420) = "Command" : DATA(421) = "Address" : DATA(422) = "Property1" : DATA(423) = "Property2" : DATA(424) = "Property3" : DATA(425) = "Property4" : DATA(426) = "Property5" : DATA(427) = "Property6" : DATA(428) = "Message" : DATA(429) = "Action_Prefix"
            DATA(430) = "ID" : DATA(431) = "Description"

            DATA(432) = "ID" : DATA(433) = "Region_ID" : DATA(434) = "Address"
            DATA(435) = "ID" : DATA(436) = "Address" : DATA(437) = "Controller_Address" : DATA(438) = "Sub_Controller_Address" : DATA(439) = "Sub_Controller_Type" : DATA(440) = "Description" : DATA(441) = "Serial_Number" : DATA(442) = "Comm_Channel" : DATA(443) = "Poll" : DATA(444) = "Comms_Setup"
            DATA(445) = "Alarm_Panel_Config"

            DATA(446) = "ID" : DATA(447) = "Trigger_ID" : DATA(448) = "Description" : DATA(449) = "Controller_Address" : DATA(450) = "Event_ID" : DATA(451) = "Source" : DATA(452) = "Property" : DATA(453) = "Time_Schedule" : DATA(454) = "Macro_ID" : DATA(455) = "TVar1" : DATA(456) = "TVar2" : DATA(457) = "TVar3" : DATA(458) = "TVar4"
            DATA(459) = "ID" : DATA(460) = "Date" : DATA(461) = "Time" : DATA(462) = "Time_Num" : DATA(463) = "Time_String" : DATA(464) = "Status" : DATA(465) = "Address" : DATA(466) = "Address_Description" : DATA(467) = "Event_Description" : DATA(468) = "Name" : DATA(469) = "Data" : DATA(470) = "Priority" : DATA(471) = "Event_ID" : DATA(472) = "Device" : DATA(473) = "Device_Type" : DATA(474) = "Dispatch" : DATA(475) = "Data2" : DATA(476) = "Region_ID"
            DATA(477) = "ID" : DATA(478) = "Date" : DATA(479) = "Time" : DATA(480) = "Time_Num" : DATA(481) = "Time_String" : DATA(482) = "Address" : DATA(483) = "Address_Description" : DATA(484) = "Device" : DATA(485) = "Device_Type" : DATA(486) = "Event_ID" : DATA(487) = "Event_Description" : DATA(488) = "Name" : DATA(489) = "Data" : DATA(490) = "Log_Type" : DATA(491) = "User_Ack_Time" : DATA(492) = "User_Ack_Date" : DATA(493) = "User_Ack_Msg" : DATA(494) = "User" : DATA(495) = "Group_ID" : DATA(496) = "Alarm_MM" : DATA(497) = "Alarm_Message" : DATA(498) = "Ack_Message" : DATA(499) = "Ack_MM" : DATA(500) = "Data2" : DATA(501) = "Region_ID" : DATA(502) = "Video_Path"
            DATA(503) = "ID" : DATA(504) = "Date" : DATA(505) = "Time" : DATA(506) = "Time_Num" : DATA(507) = "Time_String" : DATA(508) = "Module_ID" : DATA(509) = "Command" : DATA(510) = "Module_Description" : DATA(511) = "Data" : DATA(512) = "User" : DATA(513) = "ComputerName"
            ' Brackets go first so that [Interval] and similar names become bare words, which the
            ' name-quoting pass below can then find.
            ConvertToAccessSql = Replace(ConvertToAccessSql, "[", "")
            ConvertToAccessSql = Replace(ConvertToAccessSql, "]", "")
            ' Only the all-lowercase and all-uppercase spellings are replaced, because Replace
            ' here is case-sensitive.
            ConvertToAccessSql = Replace(ConvertToAccessSql, "distinctrow", "distinct")
            ConvertToAccessSql = Replace(ConvertToAccessSql, "DISTINCTROW", "distinct")
            Dim z As Integer
            z = InStr(ConvertToAccessSql, "/")

            ' Each pass reads 12 characters starting 3 before the first '/'. It expects a quoted
            ' M/D/YYYY literal there and replaces it in place with To_Date(...,'MM-DD-YYYY'). A
            ' one-digit month or day gets a leading zero, so 3/7 becomes 03-07. Other quoted text
            ' with a slash, such as 'N/A' or a path, stays as it is, and each pass goes on from
            ' the next '/'.
            Do While z > 3
                c1 = Mid(ConvertToAccessSql, z - 3, 12)
                x = InStr(c1, "'")
                If x > 0 Then
                    c1 = Mid(c1, x + 1)
                    x = InStr(c1, "'")
                    If z > 0 Then
                        'date
                        c1 = Left(c1, x - 1)
                        ' With a two-digit month the second character is not "/", and the day then
                        ' starts at position 4. With a one-digit month the day starts at position
                        ' 3.
                        Dim m As String = Left(c1, 2)
                        Dim d As String
                        If Right(m, 1) = "/" Then
                            m = Left("0" & m, 2)
                            d = Mid(c1, 3, 2)
                        Else
                            d = Mid(c1, 4, 2)
                        End If
                        ' A day followed directly by "/" has one digit and is padded the same way
                        ' as the month.
                        If Right(d, 1) = "/" Then
                            d = Left("0" & d, 2)
                        End If
                        Dim yearPart As String = Right(c1, 4)
                        ' The regex check is what keeps non-date literals untouched. Replace then
                        ' swaps every identical copy of the literal in the statement at once.
                        If System.Text.RegularExpressions.Regex.IsMatch(c1, "^\d{1,2}/\d{1,2}/\d{4}$") Then ConvertToAccessSql = Replace(ConvertToAccessSql, "'" & c1 & "'", "To_Date('" & m & "-" & d & "-" & yearPart & "','MM-DD-YYYY')")
                    End If
                End If
                z = InStr(z + 1, ConvertToAccessSql, "/")
            Loop
            ' Each column name is searched for in turn, case-insensitively, by comparing
            ' lowercased copies, and every hit is tested as a whole word before it is quoted.
            For x = 1 To 513
                y = 0
                y = InStr(y + 1, LCase(ConvertToAccessSql), LCase(DATA(x)))
                Do While y > 1
                    ' A letter, digit, underscore or double quote just before the hit means it is
                    ' part of a longer name or already quoted, and it is left alone. The double
                    ' quote matters: after "Address" is written, the next search from y+1 finds
                    ' Address again just after the inserted quote and skips it. The underscore
                    ' stops "Date" inside To_Date and "ID" inside Region_ID from being quoted.
                    Select Case Asc(Mid(ConvertToAccessSql, y - 1, 1))
                        Case 48 To 57, 65 To 90, 97 To 122, 95, 34 ' this is a-z,0-9,_
                        Case Else
                            Dim Is_Apost As Boolean
                            ' A name that sits between apostrophes on both sides is a string
                            ' literal equal to the name, such as 'Address', and is not quoted.
                            If Asc(Mid(ConvertToAccessSql, y - 1, 1)) = 39 Then 'apostrophe
                                Is_Apost = True
                            Else
                                Is_Apost = False
                            End If
                            ' A hit that ends the statement has no following character to check,
                            ' so the Else branch quotes it directly.
                            If y + Len(DATA(x)) <= Len(ConvertToAccessSql) Then
                                Select Case Asc(Mid(ConvertToAccessSql, y + Len(DATA(x)), 1))
                                    Case 48 To 57, 65 To 90, 97 To 122, 95, 34 ' this is a-z,0-9,_
                                    Case Else
                                        If Is_Apost = True Then
                                            Select Case Asc(Mid(ConvertToAccessSql, y + Len(DATA(x)), 1))
                                                Case 39
                                                    Is_Apost = False
                                            End Select
                                        End If
                                        If Is_Apost = False Then
                                            ' The matched text is replaced by the DATA spelling,
                                            ' so the casing in the output comes from the table and
                                            ' not from the input.
                                            ConvertToAccessSql = Left(ConvertToAccessSql, y - 1) & Chr(34) & DATA(x) & Chr(34) & Mid(ConvertToAccessSql, y + Len(DATA(x)))
                                        End If
                                End Select
                            Else
                                If Is_Apost = False Then
                                    ConvertToAccessSql = Left(ConvertToAccessSql, y - 1) & Chr(34) & DATA(x) & Chr(34)
                                End If
                            End If
                    End Select
                    ' The search goes on from one character past the last hit in the updated text.
                    ' After a rewrite that position lands inside the new quotes, and the
                    ' double-quote rule then skips it.
                    y = InStr(y + 1, LCase(ConvertToAccessSql), LCase(DATA(x)))
                Loop
            Next x
            ' Shrinks the table back to one element once the rewrite is done.
            ReDim DATA(0)
        End If
        Exit Function
' Any runtime error shows a message box and resumes at the next statement, so the function can
' still return partly converted SQL.
L2:
        MsgBox(Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Writes one key=value pair into the [mKey] section of 30304.ini in the Drivers folder under
    ''' RemotePath. Errors are swallowed, and the API's return value is stored in x but not checked.
    ''' </summary>
    Sub Write_Config(ByVal mKey As String, ByVal mField As String, ByVal mValue As String)
        On Error GoTo L0
        Dim x As Integer
        Dim c As String = DriverState.RemotePath & "\Drivers\" & 30304 & ".ini"
        x = DriverState.WritePrivateProfileString(mKey, mField, mValue, c)
        Exit Sub
L0:
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads mField from section mKey of the same 30304.ini file that Write_Config writes.
    ''' </summary>
    Function Read_Config(ByVal mKey As String, ByVal mField As String) As String
        Return IS2_Lib.read_info(DriverState.RemotePath & "\Drivers\" & 30304 & ".ini", mKey, mField, False)
    End Function
    ''' <summary>
    ''' Same read as Read_Config, but from 12000.ini in the Drivers folder.
    ''' </summary>
    Function Read_Config2(ByVal mKey As String, ByVal mField As String) As String
        Return IS2_Lib.read_info(DriverState.RemotePath & "\Drivers\12000.ini", mKey, mField, False)
    End Function

    ''' <summary>
    ''' Win32 constants. INFINITE as -1 is the all-bits-set value that WaitForSingleObject treats as
    ''' "no time-out".
    ''' </summary>
    Public Const NORMAL_PRIORITY_CLASS As Short = &H20S
    Public Const INFINITE As Short = -1
    ''' <summary>
    ''' ANSI kernel32 entry points declared with 32-bit Integer handles, matching the structures
    ''' below that they take ByRef.
    ''' </summary>
    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    ''' <summary>
    ''' CreateProcessA fills PROCESS_INFORMATION with open process and thread handles, and
    ''' CloseHandle is the call that releases them.
    ''' </summary>
    Public Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal ApphProcess As Integer, ByVal uExitCode As Integer) As Integer
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal blnheritHandle As Integer, ByVal dwAppProcessId As Integer) As Integer
    ''' <summary>
    ''' Process32First and Process32Next walk a snapshot from CreateToolhelp32Snapshot and expect
    ''' dwSize in PROCESSENTRY32 to be set before the first call.
    ''' </summary>
    Public Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Public Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    Public Declare Function GetConsoleTitle Lib "kernel32" Alias "GetConsoleTitleA" (ByVal lpConsoleTitle As String, ByVal nSize As Integer) As Integer

    '   window functions
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_NORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2

    ''' <summary>
    ''' Field order and sizes follow the Win32 STARTUPINFO layout because the structure is passed by
    ''' reference to CreateProcessA, and cb is the field that carries the structure's size.
    ''' </summary>
    Public Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure

    ''' <summary>
    ''' Receives the handles and IDs of a process started with CreateProcessA.
    ''' </summary>
    Public Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessID As Integer
        Dim dwThreadID As Integer
    End Structure

    ''' <summary>
    ''' Filled on each ProcessFirst/ProcessNext call, with th32ProcessID and th32ParentProcessID
    ''' identifying the process found.
    ''' </summary>
    Public Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer
        <VBFixedString(260)> Dim szexeFile As Char
    End Structure

    ''' <summary>
    ''' Feature flags decoded from the license. Of these fields, only CctvLevel is assigned in this
    ''' module.
    ''' </summary>
    Public Structure Feature_Code
        Dim Message As String
        Dim ID_Badging As Boolean
        Dim Doors As Short
        Dim CctvLevel As Short
    End Structure
End Module
