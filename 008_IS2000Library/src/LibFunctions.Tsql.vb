' Rewrites a SQL statement written in bracket-quoted, TOP-style form into text for another
' database, choosing the rewrite by the value of SQL_Server. Value 4 targets MariaDB: it escapes
' backslashes, drops dbo prefixes and brackets, turns TOP n into LIMIT n and dashes compact
' date-time literals. Value 5 does the same kind of cleanup, then lowercases both sides of each
' quoted equality after WHERE and turns LIKE into ilike. Value 2 strips brackets, maps DISTINCTROW
' to distinct, turns m/d/yyyy literals into To_Date calls and wraps each column name from a fixed
' list in double quotes. Any other value returns the input unchanged.
Option Strict Off
Option Explicit On

Partial Public Class LibFunctions

    ''' <summary>
    ''' Returns the rewritten statement as an Object. Cases 4 and 5 edit the SQL parameter and copy
    ''' it back into TSQL at their end. Case 2 edits the return value TSQL directly, which is why
    ''' TSQL is seeded with SQL first.
    ''' </summary>
    Public Function TSQL(ByVal SQL As String) As Object
        ' A runtime error in any step, such as Mid getting a start of 0, jumps to Err_Renamed,
        ' which resumes at the statement after the failing one. The function therefore never
        ' raises to its caller and returns whatever TSQL holds at the end.
        On Error GoTo Err_Renamed

        ' pos and i are Integer, so they hold any position in a statement longer than 32767.
        Dim pos As Integer
        Dim vVal, vFieldList() As String
        Dim i As Integer
        ' Scratch strings reused with different meanings per case: strName and strValue hold a
        ' field and a value in case 5, and a month and a day in case 2.
        Dim strDate As String = ""
        Dim SQLTMP As String = ""
        Dim strName As String = ""
        Dim strValue As String = ""
        Dim tmpStr As String = ""


        ' Default result, so an SQL_Server value with no Case below gives back the input text as
        ' it came in.
        TSQL = SQL
        ' Only the values 4, 5 and 2 change the text.
        Select Case SQL_Server
            Case 4

                ' In a SQL literal MariaDB reads "\\" as one backslash, and a LIKE pattern reads that
                ' one again as an escape, so a statement with LIKE gets four.
                If SQL.IndexOf(" like ", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    ' Each backslash becomes four here and two in the Else branch, so a path such
                    ' as C:\x reaches a LIKE pattern as C:\\\\x.
                    SQL = Replace(SQL, "\", "\\\\")
                Else
                    SQL = Replace(SQL, "\", "\\")
                End If
                ' Removed before the brackets are stripped; otherwise "dbo." would stay in front
                ' of the table name.
                SQL = Replace(SQL, "[dbo].", "")
                ' Must run before the general bracket removal so this one identifier keeps its
                ' quoting. In MariaDB interval is a reserved word and needs backticks.
                SQL = Replace(SQL, "[interval]", "`interval`")
                SQL = Replace(SQL, "[", "")
                SQL = Replace(SQL, "]", "")
                ' pos is the length of the prefix, 10. The test is made on a lowercased copy, so
                ' "SELECT TOP" and "select top" both match, but only at the very start of the
                ' statement.
                pos = Len("select top")
                If Left(LCase(SQL), pos) = "select top" Then
                    ' Example: "select top 5 * from t" gives SQLTMP = "5 * from t", i = 2, SQL =
                    ' "SELECT * from t", then "SELECT * from t Limit 5". The count is the text
                    ' before the first space, and Limit is appended after everything else,
                    ' including any ORDER BY.
                    SQLTMP = Trim(Mid(SQL, pos + 1))
                    i = InStr(SQLTMP, " ")
                    SQL = "SELECT" & Mid(SQLTMP, i)
                    SQLTMP = Left(SQLTMP, i - 1)
                    SQL = SQL + " Limit " + SQLTMP
                End If
                ' MariaDB refuses a date and time written as 'yyyyMMdd HH:mm:ss' (as the services write
                ' personnel.last_used), so it becomes 'yyyy-MM-dd HH:mm:ss'.
                SQL = System.Text.RegularExpressions.Regex.Replace(SQL, "'(\d{4})(\d\d)(\d\d) (\d{1,2}:\d\d(:\d\d)?)'", "'$1-$2-$3 $4'")
                TSQL = SQL
            Case 5
                ' Unlike case 4, every backslash becomes four, whether or not the statement has a
                ' LIKE.
                SQL = Replace(SQL, "\", "\\\\")
                SQL = Replace(SQL, "[dbo].", "")
                SQL = Replace(SQL, "[", "")
                SQL = Replace(SQL, "]", "")
                ' Same TOP to Limit rewrite as in case 4; see the example there.
                pos = Len("select top")
                If Left(LCase(SQL), pos) = "select top" Then
                    SQLTMP = Trim(Mid(SQL, pos + 1))
                    i = InStr(SQLTMP, " ")
                    SQL = "SELECT" & Mid(SQLTMP, i)
                    SQLTMP = Left(SQLTMP, i - 1)
                    SQL = SQL + " Limit " + SQLTMP
                End If
                ' Only the first " where " with a space on both sides is found; the text from
                ' there to the end, including any later WHERE of a subquery, is rewritten as one
                ' piece and SQLLeft is left as it is.
                pos = InStr(LCase(SQL), " where ")
                If pos > 0 Then
                    Dim SQLTMP2 As String
                    Dim SQLLeft As String = Left(SQL, pos - 1)
                    SQLTMP2 = Mid(SQL, pos)

                    ' Each pass turns one " = '" into " = lower('", which the search no longer
                    ' matches, so the loop ends after every quoted equality has been handled once.
                    Do
                        ' Lower the field name and the compared value
                        pos = InStr(LCase(SQLTMP2), " = '")
                        If pos > 0 Then
                            ' strName is all text before " = '", and its last space-separated word
                            ' is taken as the field. Example: " where name = 'Bob' and x = 'y'"
                            ' gives i = 7 and strValue = "name", so strName becomes " where
                            ' lower(name)".
                            strName = Left(SQLTMP2, pos - 1)
                            i = InStrRev(strName, " ")
                            strValue = Trim(Mid(strName, i + 1))
                            ' A field written as "(name" keeps its opening parenthesis outside the
                            ' call, giving "(lower(name)", so a grouping parenthesis still pairs
                            ' up.
                            If Left(strValue, 1) = "(" Then
                                strName = Left(strName, i - 1) & " (lower(" & Mid(strValue, 2) & ")"
                            Else
                                strName = Left(strName, i - 1) & " lower(" & strValue & ")"
                            End If
                            ' tmpStr is the text after the opening quote, and pos finds the first
                            ' closing quote. For "Bob' and x = 'y'", pos = 4 and strValue =
                            ' "Bob'", which gives "lower('Bob') and x = 'y'".
                            tmpStr = Mid(SQLTMP2, pos + 4)
                            pos = InStr(tmpStr, "'")
                            strValue = Left(tmpStr, pos)
                            strValue = "lower('" & strValue & ")" & Mid(tmpStr, pos + 1)
                            ' The rest of the clause after the first literal is carried along, so
                            ' the next pass finds the following equality, here x = 'y'.
                            SQLTMP2 = strName & " = " & strValue
                        Else
                            Exit Do
                        End If
                    Loop

                    ' Inserting "i" after the space turns " like '" into " ilike '". Because
                    ' "like" is then preceded by "i", the search no longer matches it and the loop
                    ' moves to the next LIKE.
                    Do
                        pos = InStr(LCase(SQLTMP2), " like '")
                        If pos > 0 Then
                            SQLTMP2 = Left(SQLTMP2, pos) & "i" & Mid(SQLTMP2, pos + 1)
                        Else
                            Exit Do
                        End If
                    Loop

                    ' Joins the untouched text before WHERE to the rewritten clause.
                    SQL = SQLLeft & SQLTMP2

                End If

                TSQL = SQL
            Case 2

                ' Set when the character before a matched name is a single quote (code 39); the
                ' end-of-text branch leaves such a match unquoted.
                Dim Rem_intStart As Boolean

                ' 520 slots, but only indexes 1 to 513 are filled and read by the loop below.
                ReDim vFieldList(520)

                ' Names repeat across entries (ID, Description, Region_ID and others). A repeat
                ' does no harm, because by its turn the earlier pass has already wrapped the name
                ' in double quotes, and a match preceded by a double quote is skipped.
                vFieldList(1) = "ID"
                vFieldList(2) = "Module"
                vFieldList(3) = "Feature"
                vFieldList(4) = "Message"
                vFieldList(5) = "ID"
                vFieldList(6) = "Description"
                vFieldList(7) = "Region"
                vFieldList(8) = "ID"
                vFieldList(9) = "Name"
                vFieldList(10) = "Home_Phone_Number"
                vFieldList(11) = "Work_Phone_Number"
                vFieldList(12) = "Pager_Number"
                vFieldList(13) = "Pager_Information"
                vFieldList(14) = "E_Mail_Address"
                vFieldList(15) = "Address1"
                vFieldList(16) = "Address2"
                vFieldList(17) = "Address3"
                vFieldList(18) = "Address4"
                vFieldList(19) = "Region"
                vFieldList(20) = "Ver"
                vFieldList(21) = "ID"
                vFieldList(22) = "Description"
                vFieldList(23) = "Region"
                vFieldList(24) = "ID"
                vFieldList(25) = "Event_ID"
                vFieldList(26) = "Description"
                vFieldList(27) = "Log_Type"
                vFieldList(28) = "Triggerred"
                vFieldList(29) = "Alarm_MM"
                vFieldList(30) = "Alarm_Message"
                vFieldList(31) = "RouteID"
                vFieldList(32) = "ID"
                vFieldList(33) = "Holiday_ID"
                vFieldList(34) = "Holiday_Date"
                vFieldList(35) = "Description"
                vFieldList(36) = "Holiday_Duration"
                vFieldList(37) = "Holiday_Type"
                vFieldList(38) = "Region_ID"
                vFieldList(39) = "ID"
                vFieldList(40) = "Card_Number"
                vFieldList(41) = "Re_Issue_Code"
                vFieldList(42) = "Hot_Stamp_Number"
                vFieldList(43) = "Last_Name"
                vFieldList(44) = "First_Name"
                vFieldList(45) = "Activate_Date"
                vFieldList(46) = "De_Activate_Date"
                vFieldList(47) = "Access_Level1"
                vFieldList(48) = "Access_Level2"
                vFieldList(49) = "Access_Level3"
                vFieldList(50) = "Access_Level4"
                vFieldList(51) = "Access_Level5"
                vFieldList(52) = "Access_Level6"
                vFieldList(53) = "Card_Type"
                vFieldList(54) = "Trigger_Code"
                vFieldList(55) = "PIN"
                vFieldList(56) = "Bar_Code"
                vFieldList(57) = "Modified_Date"
                vFieldList(58) = "Modified_By"
                vFieldList(59) = "Company"
                vFieldList(60) = "Department"
                vFieldList(61) = "Title"
                vFieldList(62) = "Employee_Number"
                vFieldList(63) = "Photo"
                vFieldList(64) = "Signature"
                vFieldList(65) = "DOB"
                vFieldList(66) = "DOH"
                vFieldList(67) = "Work_Number"
                vFieldList(68) = "Home_Number"
                vFieldList(69) = "Address1"
                vFieldList(70) = "Address2"
                vFieldList(71) = "E_Mail"
                vFieldList(72) = "Vacation_Start_Date"
                vFieldList(73) = "Vacation_Stop_Date"
                vFieldList(74) = "Temp_Start_Date"
                vFieldList(75) = "Temp_Stop_Date"
                vFieldList(76) = "Region"
                vFieldList(77) = "Last_Used"
                vFieldList(78) = "User_Flag"
                vFieldList(79) = "Use_Limit"
                vFieldList(80) = "Custom1"
                vFieldList(81) = "Custom2"
                vFieldList(82) = "Custom3"
                vFieldList(83) = "Custom4"
                vFieldList(84) = "Custom5"
                vFieldList(85) = "Custom6"
                vFieldList(86) = "Custom7"
                vFieldList(87) = "Custom8"
                vFieldList(88) = "Custom9"
                vFieldList(89) = "Custom10"
                vFieldList(90) = "Custom11"
                vFieldList(91) = "Custom12"
                vFieldList(92) = "Custom13"
                vFieldList(93) = "Custom14"
                vFieldList(94) = "Custom15"
                vFieldList(95) = "Custom16"
                vFieldList(96) = "Custom17"
                vFieldList(97) = "Custom18"
                vFieldList(98) = "Custom19"
                vFieldList(99) = "Custom20"
                vFieldList(100) = "Custom21"
                vFieldList(101) = "Custom22"
                vFieldList(102) = "Custom23"
                vFieldList(103) = "Custom24"
                vFieldList(104) = "Custom25"
                vFieldList(105) = "Custom26"
                vFieldList(106) = "Custom27"
                vFieldList(107) = "Custom28"
                vFieldList(108) = "Custom29"
                vFieldList(109) = "Custom30"
                vFieldList(110) = "Custom31"
                vFieldList(111) = "Custom32"
                vFieldList(112) = "Custom33"
                vFieldList(113) = "Custom34"
                vFieldList(114) = "Custom35"
                vFieldList(115) = "Custom36"
                vFieldList(116) = "Custom37"
                vFieldList(117) = "Custom38"
                vFieldList(118) = "Custom39"
                vFieldList(119) = "Custom40"
                vFieldList(120) = "Custom41"
                vFieldList(121) = "Custom42"
                vFieldList(122) = "Custom43"
                vFieldList(123) = "Custom44"
                vFieldList(124) = "Custom45"
                vFieldList(125) = "Custom46"
                vFieldList(126) = "Custom47"
                vFieldList(127) = "Custom48"
                vFieldList(128) = "Custom49"
                vFieldList(129) = "Custom50"
                vFieldList(130) = "Facility_Code_Flag"
                vFieldList(131) = "Facility_Code"
                vFieldList(132) = "Card_Number2"
                vFieldList(133) = "P_I_N"
                vFieldList(134) = "Badge_Type"
                vFieldList(135) = "Last_Printed"
                vFieldList(136) = "SSN"
                vFieldList(137) = "Middle_Initial"
                vFieldList(138) = "Record_Number"
                vFieldList(139) = "ACR1"
                vFieldList(140) = "ACR2"
                vFieldList(141) = "Time_Schedule1"
                vFieldList(142) = "Time_Schedule2"
                vFieldList(143) = "Guard_Tour"
                vFieldList(144) = "Biometric"
                vFieldList(145) = "Record_ID"
                vFieldList(146) = "Region"
                vFieldList(147) = "Record_Number"
                vFieldList(148) = "ACL1"
                vFieldList(149) = "ACL2"
                vFieldList(150) = "ACL3"
                vFieldList(151) = "ACL4"
                vFieldList(152) = "ACL5"
                vFieldList(153) = "ACL6"
                vFieldList(154) = "ACR1"
                vFieldList(155) = "ACR2"
                vFieldList(156) = "Time_Schedule1"
                vFieldList(157) = "Time_Schedule2"
                vFieldList(158) = "ACL7"
                vFieldList(159) = "ACL8"
                vFieldList(160) = "ACL9"
                vFieldList(161) = "ACL10"
                vFieldList(162) = "ACL11"
                vFieldList(163) = "ACL12"
                vFieldList(164) = "ACL13"
                vFieldList(165) = "ACL14"
                vFieldList(166) = "ACL15"
                vFieldList(167) = "ACL16"
                vFieldList(168) = "ACL17"
                vFieldList(169) = "ACL18"
                vFieldList(170) = "ACL19"
                vFieldList(171) = "ACL20"
                vFieldList(172) = "ACL21"
                vFieldList(173) = "ACL22"
                vFieldList(174) = "ACL23"
                vFieldList(175) = "ACL24"
                vFieldList(176) = "ACL25"
                vFieldList(177) = "ACL26"
                vFieldList(178) = "ACL27"
                vFieldList(179) = "ACL28"
                vFieldList(180) = "ACL29"
                vFieldList(181) = "ACL30"
                vFieldList(182) = "ID"
                vFieldList(183) = "TimeSchedule_ID"
                vFieldList(184) = "Description"
                vFieldList(185) = "TS_ID"
                vFieldList(186) = "Region_ID"
                vFieldList(187) = "ID"
                vFieldList(188) = "TimeSchedule_ID"
                vFieldList(189) = "Interval"
                vFieldList(190) = "Begin_Time"
                vFieldList(191) = "End_Time"
                vFieldList(192) = "Monitor_Point_Group_ID"
                vFieldList(193) = "Control_Point_Group_ID"
                vFieldList(194) = "Reader_Group_ID"
                vFieldList(195) = "Monday"
                vFieldList(196) = "Tuesday"
                vFieldList(197) = "Wednesday"
                vFieldList(198) = "Thursday"
                vFieldList(199) = "Friday"
                vFieldList(200) = "Saturday"
                vFieldList(201) = "Sunday"
                vFieldList(202) = "Holiday"
                vFieldList(203) = "Region_ID"
                vFieldList(204) = "ID"
                vFieldList(205) = "Description"
                vFieldList(206) = "ACL_ID"
                vFieldList(207) = "ACRG_ID"
                vFieldList(208) = "Time_Schedule"
                vFieldList(209) = "Device_Address"
                vFieldList(210) = "Floor_Group_ID"
                vFieldList(211) = "Region_ID"
                vFieldList(212) = "ACL_ID"
                vFieldList(213) = "Description"
                vFieldList(214) = "Region_ID"
                vFieldList(215) = "ACRG_ID"
                vFieldList(216) = "Device_Address"
                vFieldList(217) = "Region_ID"
                vFieldList(218) = "ACRG_ID"
                vFieldList(219) = "Description"
                vFieldList(220) = "Region_ID"
                vFieldList(221) = "Controller_Address"
                vFieldList(222) = "Area_Number"
                vFieldList(223) = "Description"
                vFieldList(224) = "Multi_Occupancy"
                vFieldList(225) = "Access_Control"
                vFieldList(226) = "Occupancy_Control"
                vFieldList(227) = "Occupancy_Count"
                vFieldList(228) = "Maximum_Occupancy"
                vFieldList(229) = "Occ_Up"
                vFieldList(230) = "Occ_Down"
                vFieldList(231) = "Address"
                vFieldList(232) = "MSG"
                vFieldList(233) = "Send"
                vFieldList(234) = "ID"
                vFieldList(235) = "Driver_ID"
                vFieldList(236) = "Channel"
                vFieldList(237) = "Type"
                vFieldList(238) = "Port"
                vFieldList(239) = "Baud_Rate"
                vFieldList(240) = "Time_Out"
                vFieldList(241) = "Retry"
                vFieldList(242) = "Modem_Name"
                vFieldList(243) = "Port2"
                vFieldList(244) = "Port_Type"
                vFieldList(245) = "Baud_Rate2"
                vFieldList(246) = "Phone_Number"
                vFieldList(247) = "Dial_Time1"
                vFieldList(248) = "Dial_Time2"
                vFieldList(249) = "ON_Time"
                vFieldList(250) = "Description"
                vFieldList(251) = "Site"
                vFieldList(252) = "ID"
                vFieldList(253) = "Driver_ID"
                vFieldList(254) = "Address"
                vFieldList(255) = "Controller_Address"
                vFieldList(256) = "Physical_Address"
                vFieldList(257) = "Controller_Type"
                vFieldList(258) = "Description"
                vFieldList(259) = "Baud_Rate"
                vFieldList(260) = "Channel"
                vFieldList(261) = "Card_Format1"
                vFieldList(262) = "Card_Format2"
                vFieldList(263) = "Card_Format3"
                vFieldList(264) = "Card_Format4"
                vFieldList(265) = "Card_Format5"
                vFieldList(266) = "Card_Format6"
                vFieldList(267) = "Card_Format7"
                vFieldList(268) = "Card_Format8"
                vFieldList(269) = "Connection_Type"
                vFieldList(270) = "Retry_Count"
                vFieldList(271) = "Poll_Delay"
                vFieldList(272) = "Password"
                vFieldList(273) = "EC_1_Name"
                vFieldList(274) = "EC_1_Physical_Address"
                vFieldList(275) = "EC_1_IP_Address"
                vFieldList(276) = "EC_1_Subnet_Mask"
                vFieldList(277) = "EC_1_Default_Gateway"
                vFieldList(278) = "EC_1_Baud_Rate"
                vFieldList(279) = "Max_Time_Schedules"
                vFieldList(280) = "Max_Holidays"
                vFieldList(281) = "Max_Cards"
                vFieldList(282) = "GMT_Offset"
                vFieldList(283) = "Daylight_Saving"
                vFieldList(284) = "Poll"
                vFieldList(285) = "Auto_Disconnect_Time"
                vFieldList(286) = "Model"
                vFieldList(287) = "Max_Events"
                vFieldList(288) = "Max_PIN_Digits"
                vFieldList(289) = "Site"
                vFieldList(290) = "Area1"
                vFieldList(291) = "Area2"
                vFieldList(292) = "Area3"
                vFieldList(293) = "Area4"
                vFieldList(294) = "Area5"
                vFieldList(295) = "Area6"
                vFieldList(296) = "Area7"
                vFieldList(297) = "Broadcast"
                vFieldList(298) = "Max_Bio_Records"
                vFieldList(299) = "Bio_Record_Type"
                vFieldList(300) = "Bio_Flags"
                vFieldList(301) = "Bio_Default_Min_Score"
                vFieldList(302) = "Bio_Min_Score"
                vFieldList(303) = "Bio_Template_Size"
                vFieldList(304) = "ID"
                vFieldList(305) = "Driver"
                vFieldList(306) = "Controller"
                vFieldList(307) = "Begin_Year"
                vFieldList(308) = "Begin_Month"
                vFieldList(309) = "Begin_Day"
                vFieldList(310) = "Begin_Hour"
                vFieldList(311) = "Begin_Minute"
                vFieldList(312) = "Begin_Second"
                vFieldList(313) = "End_Year"
                vFieldList(314) = "End_Month"
                vFieldList(315) = "End_Day"
                vFieldList(316) = "End_Hour"
                vFieldList(317) = "End_Minute"
                vFieldList(318) = "End_Second"
                vFieldList(319) = "ID"
                vFieldList(320) = "Address"
                vFieldList(321) = "Sub_Controller_Address"
                vFieldList(322) = "Device_Address"
                vFieldList(323) = "Device"
                vFieldList(324) = "Device_Type"
                vFieldList(325) = "Group_ID"
                vFieldList(326) = "Status"
                vFieldList(327) = "Description"
                vFieldList(328) = "Alarm_MM"
                vFieldList(329) = "Alarm_Message"
                vFieldList(330) = "Ack_MM"
                vFieldList(331) = "Ack_Message"
                vFieldList(332) = "Priority"
                vFieldList(333) = "Contact"
                vFieldList(334) = "Graphic"
                vFieldList(335) = "X"
                vFieldList(336) = "Y"
                vFieldList(337) = "Layer"
                vFieldList(338) = "Size"
                vFieldList(339) = "Time_Schedule"
                vFieldList(340) = "Logging"
                vFieldList(341) = "Shunt_Time"
                vFieldList(342) = "Abort_Delay_Time"
                vFieldList(343) = "Debounce_Time"
                vFieldList(344) = "Input_Supervision"
                vFieldList(345) = "Hold_Time"
                vFieldList(346) = "Momentary_Time"
                vFieldList(347) = "Default_Relay_State"
                vFieldList(348) = "Anti_Passback"
                vFieldList(349) = "APB_In_Area"
                vFieldList(350) = "APB_Out_Area"
                vFieldList(351) = "APB_Delay"
                vFieldList(352) = "LED_Configuration"
                vFieldList(353) = "Default_Reader_Mode"
                vFieldList(354) = "Offline_Reader_Mode"
                vFieldList(355) = "Override_Reader_Mode"
                vFieldList(356) = "Reader_Functions"
                vFieldList(357) = "Door_Strike_Sub_Controller"
                vFieldList(358) = "Door_Strike_Address"
                vFieldList(359) = "Door_Strike_Mode"
                vFieldList(360) = "Door_Contact_Sub_Controller"
                vFieldList(361) = "Door_Contact_Address"
                vFieldList(362) = "REX1_Sub_Controller"
                vFieldList(363) = "REX1_Address"
                vFieldList(364) = "REX2_Sub_Controller"
                vFieldList(365) = "REX2_Address"
                vFieldList(366) = "Pre_Alarm_Time"
                vFieldList(367) = "ADA_Strike_Time"
                vFieldList(368) = "ADA_Held_Time"
                vFieldList(369) = "Reader_Settings"
                vFieldList(370) = "Notify"
                vFieldList(371) = "_Bypass"
                vFieldList(372) = "Latch_Mode"
                vFieldList(373) = "Entry_Delay"
                vFieldList(374) = "Exit_Delay"
                vFieldList(375) = "Enabled"
                vFieldList(376) = "Event_Type"
                vFieldList(377) = "Event_Source"
                vFieldList(378) = "Elevator_Flags"
                vFieldList(379) = "Alarm_Area_Config"
                vFieldList(380) = "LPD_Flag"
                vFieldList(381) = "LPD_Limit"
                vFieldList(382) = "LPD_Time"
                vFieldList(383) = "ID"
                vFieldList(384) = "Driver_ID"
                vFieldList(385) = "Driver_Type"
                vFieldList(386) = "Computer_Name"
                vFieldList(387) = "Description"
                vFieldList(388) = "Max_Controllers"
                vFieldList(389) = "Max_Channels"
                vFieldList(390) = "Debug_Mode"
                vFieldList(391) = "Max_Log_File_Size"
                vFieldList(392) = "Max_Time_Schedules"
                vFieldList(393) = "Max_Holidays"
                vFieldList(394) = "Elevator_Floor_ID"
                vFieldList(395) = "Description"
                vFieldList(396) = "Region_ID"
                vFieldList(397) = "Floor_Group_ID"
                vFieldList(398) = "Description"
                vFieldList(399) = "Region_ID"
                vFieldList(400) = "Floor_Group_ID"
                vFieldList(401) = "Floor_Address"
                vFieldList(402) = "TimeSchedule"
                vFieldList(403) = "Region_ID"
                vFieldList(404) = "Device_Address"
                vFieldList(405) = "Guard_Tour_ID"
                vFieldList(406) = "Description"
                vFieldList(407) = "Region_ID"
                vFieldList(408) = "Guard_Tour_ID"
                vFieldList(409) = "Region_ID"
                vFieldList(410) = "Address"
                vFieldList(411) = "Status"
                vFieldList(412) = "Time_Interval"
                vFieldList(413) = "ID"
                vFieldList(414) = "Macro_ID"
                vFieldList(415) = "Controller_Address"
                vFieldList(416) = "Description"
                vFieldList(417) = "ID"
                vFieldList(418) = "Macro_ID"
                vFieldList(419) = "Controller_Address"
                vFieldList(420) = "Command"
                vFieldList(421) = "Address"
                vFieldList(422) = "Property1"
                vFieldList(423) = "Property2"
                vFieldList(424) = "Property3"
                vFieldList(425) = "Property4"
                vFieldList(426) = "Property5"
                vFieldList(427) = "Property6"
                vFieldList(428) = "Message"
                vFieldList(429) = "Action_Prefix"
                vFieldList(430) = "ID"
                vFieldList(431) = "Description"
                vFieldList(432) = "ID"
                vFieldList(433) = "Region_ID"
                vFieldList(434) = "Address"
                vFieldList(435) = "ID"
                vFieldList(436) = "Address"
                vFieldList(437) = "Controller_Address"
                vFieldList(438) = "Sub_Controller_Address"
                vFieldList(439) = "Sub_Controller_Type"
                vFieldList(440) = "Description"
                vFieldList(441) = "Serial_Number"
                vFieldList(442) = "Comm_Channel"
                vFieldList(443) = "Poll"
                vFieldList(444) = "Comms_Setup"
                vFieldList(445) = "Alarm_Panel_Config"
                vFieldList(446) = "ID"
                vFieldList(447) = "Trigger_ID"
                vFieldList(448) = "Description"
                vFieldList(449) = "Controller_Address"
                vFieldList(450) = "Event_ID"
                vFieldList(451) = "Source"
                vFieldList(452) = "Property"
                vFieldList(453) = "Time_Schedule"
                vFieldList(454) = "Macro_ID"
                vFieldList(455) = "TVar1"
                vFieldList(456) = "TVar2"
                vFieldList(457) = "TVar3"
                vFieldList(458) = "TVar4"
                vFieldList(459) = "ID"
                vFieldList(460) = "Date"
                vFieldList(461) = "Time"
                vFieldList(462) = "Time_Num"
                vFieldList(463) = "Time_String"
                vFieldList(464) = "Status"
                vFieldList(465) = "Address"
                vFieldList(466) = "Address_Description"
                vFieldList(467) = "Event_Description"
                vFieldList(468) = "Name"
                vFieldList(469) = "Data"
                vFieldList(470) = "Priority"
                vFieldList(471) = "Event_ID"
                vFieldList(472) = "Device"
                vFieldList(473) = "Device_Type"
                vFieldList(474) = "Dispatch"
                vFieldList(475) = "Data2"
                vFieldList(476) = "Region_ID"
                vFieldList(477) = "ID"
                vFieldList(478) = "Date"
                vFieldList(479) = "Time"
                vFieldList(480) = "Time_Num"
                vFieldList(481) = "Time_String"
                vFieldList(482) = "Address"
                vFieldList(483) = "Address_Description"
                vFieldList(484) = "Device"
                vFieldList(485) = "Device_Type"
                vFieldList(486) = "Event_ID"
                vFieldList(487) = "Event_Description"
                vFieldList(488) = "Name"
                vFieldList(489) = "Data"
                vFieldList(490) = "Log_Type"
                vFieldList(491) = "User_Ack_Time"
                vFieldList(492) = "User_Ack_Date"
                vFieldList(493) = "User_Ack_Msg"
                vFieldList(494) = "User"
                vFieldList(495) = "Group_ID"
                vFieldList(496) = "Alarm_MM"
                vFieldList(497) = "Alarm_Message"
                vFieldList(498) = "Ack_Message"
                vFieldList(499) = "Ack_MM"
                vFieldList(500) = "Data2"
                vFieldList(501) = "Region_ID"
                vFieldList(502) = "Video_Path"
                vFieldList(503) = "ID"
                vFieldList(504) = "Date"
                vFieldList(505) = "Time"
                vFieldList(506) = "Time_Num"
                vFieldList(507) = "Time_String"
                vFieldList(508) = "Module_ID"
                vFieldList(509) = "Command"
                vFieldList(510) = "Module_Description"
                vFieldList(511) = "Data"
                vFieldList(512) = "User"
                vFieldList(513) = "ComputerName"

                ' Option Strict Off lets the Object TSQL pass to Replace and InStr as a string.
                ' Convert.ToString is used where Mid is given TSQL.
                TSQL = Replace(TSQL, "[", "")
                TSQL = Replace(TSQL, "]", "")
                ' Only the all-lowercase and all-uppercase spellings are mapped; mixed case such
                ' as "DistinctRow" stays.
                TSQL = Replace(TSQL, "distinctrow", "distinct")
                TSQL = Replace(TSQL, "DISTINCTROW", "distinct")
                ' Scans each slash for a quoted m/d/yyyy literal. pos must be above 3 so the
                ' 12-character window starting three characters before the slash begins at
                ' position 1 or later.
                pos = InStr(TSQL, "/")
                Do While pos > 3
                    ' 12 characters hold the longest form, 'mm/dd/yyyy' with both quotes, when the
                    ' opening quote sits three characters before the slash. With a one-digit month
                    ' the quote is two characters back and the window still covers it.
                    strDate = Mid(Convert.ToString(TSQL), pos - 3, 12)
                    i = InStr(strDate, "'")
                    If i > 0 Then
                        ' Everything from the first quote in the window up to the next quote is
                        ' taken as the literal's content. If no closing quote falls inside the
                        ' window, nothing is changed.
                        strDate = Mid(strDate, i + 1)
                        i = InStr(strDate, "'")
                        If i > 0 Then
                            strDate = Left(strDate, i - 1)
                            ' Month: for "m/d/yyyy", Left gives "m/", which ends in "/", so it
                            ' becomes "0m" and the day starts at character 3. For "mm/d/yyyy" the
                            ' month is "mm" and the day starts at character 4.
                            strName = Left(strDate, 2)
                            If Right(strName, 1) = "/" Then
                                strName = Left("0" + strName, 2)
                                strValue = Mid(strDate, 3, 2)
                            Else
                                strValue = Mid(strDate, 4, 2)
                            End If
                            ' A one-digit day read as "d/" is padded the same way to "0d". tmpStr
                            ' takes the last four characters as the year.
                            If Right(strValue, 1) = "/" Then
                                strValue = Left("0" + strValue, 2)
                            End If
                            tmpStr = Right(strDate, 4)
                            ' Replace changes every copy of the same literal in one step. Other
                            ' quoted text with a slash, such as 'N/A' or a path, stays as it is.
                            If System.Text.RegularExpressions.Regex.IsMatch(strDate, "^\d{1,2}/\d{1,2}/\d{4}$") Then TSQL = Replace(TSQL, "'" & strDate & "'", "To_Date('" & strName & "-" & strValue & "-" & tmpStr & "','MM-DD-YYYY')")
                        End If
                    End If
                    ' The inserted To_Date text has no slash, so searching on from pos + 1 in the
                    ' new text reaches the next slash after the replaced literal.
                    pos = InStr(pos + 1, TSQL, "/")
                Loop

                ' For each listed name, every occurrence in the statement is wrapped in double
                ' quotes when it stands as a whole word. The search runs on a lowercased copy, and
                ' the inserted text uses the list's own spelling.
                For i = 1 To 513

                    pos = 0
                    ' A name found at position 1 ends the While test at once, so the scan for that
                    ' name stops there.
                    pos = InStr(pos + 1, LCase(TSQL), LCase(vFieldList(i)))
                    Do While pos > 1
                        ' ASCII codes 34 (double quote), 48–57 (digits), 65–90 and 97–122
                        ' (letters) and 95 (underscore) before the match mean it is part of a
                        ' longer identifier, such as Date inside Holiday_Date, or already quoted,
                        ' so it is left as it is.
                        Select Case Asc(Mid(Convert.ToString(TSQL), pos - 1, 1))
                            Case 34, 48 To 57, 65 To 90, 97 To 122, 95
                                ' Do nothing
                            Case Else
                                ' See if it is a field name already
                                If Asc(Mid(Convert.ToString(TSQL), pos - 1, 1)) = 39 Then
                                    Rem_intStart = True
                                Else
                                    Rem_intStart = False
                                End If
                                ' A name that ends the statement has no following character to
                                ' test, so only the preceding single quote decides.
                                If pos + Len(vFieldList(i)) > Len(TSQL) Then
                                    If Not Rem_intStart Then TSQL = Left(TSQL, pos - 1) & """" & vFieldList(i) & """"
                                Else
                                    ' The same character classes after the match reject partial
                                    ' words, such as Address inside Address1 or Time inside
                                    ' Time_Num.
                                    Select Case Asc(Mid(Convert.ToString(TSQL), pos + Len(vFieldList(i)), 1))
                                        Case 34, 48 To 57, 65 To 90, 97 To 122, 95
                                            ' Do nothing
                                        Case Else
                                            If Rem_intStart Then
                                                If Asc(Mid(Convert.ToString(TSQL), pos + Len(vFieldList(i)), 1)) = 39 Then
                                                    Rem_intStart = False
                                                End If
                                            End If
                                            ' Inserting the opening double quote moves the name
                                            ' one character right. The next search from pos + 1
                                            ' finds it again, but now preceded by code 34, so it
                                            ' is skipped and the loop does not repeat forever.
                                            If Not Rem_intStart Then TSQL = Left(TSQL, pos - 1) & """" & vFieldList(i) & """" & Mid(Convert.ToString(TSQL), pos + Len(vFieldList(i)))
                                    End Select
                                End If
                        End Select
                        ' The search runs again on the updated text, so positions stay valid after
                        ' each insertion.
                        pos = InStr(pos + 1, LCase(TSQL), LCase(vFieldList(i)))
                    Loop

                Next

                ' Shrinks the table back to a single empty slot once all names have been
                ' processed; it is rebuilt on every call with SQL_Server = 2.
                ReDim vFieldList(0)
        End Select
        ' Keeps normal flow from falling into the error handler below.
        Exit Function
Err_Renamed:
        ' Resume Next continues with the statement after the one that failed, so the remaining
        ' rewrites in the chosen case still run.
        Resume Next

    End Function


End Class
