' Turns one driver event into log, alarm, on-screen and e-mail output. I_logevent takes the event
' time, source address and event code, derives a timestamp in several formats, and picks a
' description and a sub-message according to the code's two-letter prefix. For some codes it also
' fires follow-on actions: commands to other drivers, camera triggers, timed outputs or scheduled
' macros. It may then write an e-mail request file, and it uses the log type to decide which of
' II_LogEvent, II_LogAlarm and II_DisplayEvent receive the shared values. II_DisplayEvent builds
' one tab-separated line for the event manager, and both routines stop early once
' SystemHelper.Data_Error is True.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Module DriverState

	''' <summary>
	''' ddt is the event time, which is either "0"/empty or text shaped like "MMM dd, yyyy
	''' HH:mm:ss". lt selects the outputs; its default of 0 performs the lookups and the e-mail step
	''' but logs nothing.
	''' </summary>
	Public Sub I_logevent(ByVal ddt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByRef lt As Short = 0, Optional ByVal cinfo As String = "")

		On Error GoTo err_I_logevent

		Dim ev_sub_msg As String
		Dim where_msg As String
		Dim like_name As String
		Dim s As String
		Dim l As Short
		Dim d_log, t_log As String
		Dim tslog As String
		Dim log_now As Date
		Dim file_out As Short
		Dim card_type As Short
		Dim r As Double
		Dim io_on_time As String
		Dim io_off_time As String
		Dim existing As String
		Dim io_time As String
		Dim add_pt As String
		Dim car_rpt_cnt As String
		Dim u_region_data As String
		Dim reg_ret As Short
		Dim Alarm_addr As String
		Dim Slash_Location As Short
		Dim Slash_Location_var As Short
		Dim section_num_text As String
		Dim source_dev_ad As String
		Dim source_cnr_gap, source_cnr_add, source_dev_drv As Short
		Dim RS As Recordset
		Dim tz_ofst, c2 As Short
		Dim add_cnr As String
		Dim add_out As Short
		Dim vCmdfile As String
		Dim add_gp, add_sub As Short
		Dim file_is_open As Boolean
		Dim prgDate As String
		Dim pt_add As String
		Dim event_time As String
		Dim q1 As String
		Dim STRINGS() As String
		Dim alarm_msg As String
		Dim f_to, f_from, f_body, f_subject As String
		Dim fname As String

		' Clearing the flag first means the early exits further down react only to failures raised
		' during this call.
		SystemHelper.Data_Error = False
		event_time = ddt
		Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)

		reg_ret = 0
		Alarm_addr = Driver_ID
		'Added the code below in order to get the correct Driver_Id when the
		'event is being set by an is2000 controller
		Select Case e
			' Heartbeat codes keep the bare Driver_ID. Other codes append the text between the
			' first and second dots of src, so "3.12.5" gives Driver_ID & ".12". With no second
			' dot, the rest after the first dot is taken, so "3.12" also gives ".12".
			Case "HS001", "HS002"
			Case Else
				Slash_Location = InStr(src, ".")
				Slash_Location_var = InStr(Slash_Location + 1, src, ".")
				section_num_text = Mid(src, Slash_Location + 1, Math.Abs(Slash_Location_var - (Slash_Location + 1)))
				Alarm_addr = Driver_ID & "." & section_num_text
		End Select

		'Temp Code to allow com 14 to be used as a IS2000 Driver
		Select Case e
			Case "RO018", "RO017", "RO050"
				where_msg = cinfo
			Case Else
				' RO018, RO017 and RO050 take their event text from the caller; every other code
				' looks it up.
				where_msg = "" & res_event_desc(e)
		End Select

		' For "0" or empty, the current clock is used. Note that tslog then holds HHmm, while a
		' supplied time produces HHmm.ss.
		If event_time = "0" Or event_time = "" Then
			If ZULU_Time = 0 Then
				'Local Date and Time
				log_now = Now
				t_log = log_now.ToString("HH:mm:ss")
				tslog = log_now.ToString("HHmm")
				tslog = Replace(tslog, ",", ".")
				d_log = log_now.ToString("MMddyyyy")
				event_time = log_now.ToString("MMM dd, yyyy") & "  " & t_log
			Else
				GmtOffset = Get_GMT()
				'GMT Time and Date
				log_now = DateAdd(DateInterval.Second, -GmtOffset, Now)
				t_log = log_now.ToString("HH:mm:ss")
				tslog = log_now.ToString("HHmm")
				tslog = Replace(tslog, ",", ".")
				d_log = log_now.ToString("MMddyyyy")
				event_time = log_now.ToString("MMM dd, yyyy") & "  " & t_log
			End If
		Else
			' Splitting on single spaces puts the day with its comma in element 1 and the year in
			' element 2. The double space leaves an empty element before the time, which is why
			' the time is read as the last 8 characters. For example, a time of 13:45:10 gives
			' tslog "1345.10", and the month is recovered by parsing the whole string, giving
			' d_log as MMddyyyy.
			STRINGS = Split(event_time, " ")
			d_log = Left(STRINGS(1), 2) & STRINGS(2)
			t_log = Right(event_time, 8)
			tslog = Left(t_log, 2) & Mid(t_log, 4, 2) & "." & Right(t_log, 2)
			d_log = Right("00" & CStr(Date.Parse(event_time).Month), 2) & d_log
		End If

		'YYYYMMDD
		prgDate = Right(d_log, 4) & Left(d_log, 2) & Mid(d_log, 3, 2)

		' prgDate has already been sliced from d_log in its MMddyyyy form, so d_log can only be
		' reordered after that point.
		Select Case UK_Date
			Case 1
				d_log = Mid(d_log, 3, 2) & Left(d_log, 2) & Right(d_log, 4) ' DDMMYYYY
			Case 2
				d_log = prgDate
		End Select

		If SQL_Server = 0 Then
			' Jet/Access needs #yyyy-MM-dd# date literals, while SQL Server gets quoted 'yyyyMMdd'
			' text. q1 holds only the date, and prgDate holds the date plus the time.
			q1 = "#" & Left(prgDate, 4) & "-" & Mid(prgDate, 5, 2) & "-" & Right(prgDate, 2) & "#"

			prgDate = "#" & Left(prgDate, 4) & "-" & Mid(prgDate, 5, 2) & "-" & Right(prgDate, 2) & " " & t_log & "#"
		Else
			q1 = "'" & prgDate & "'"

			prgDate = "'" & prgDate & " " & t_log & "'"
		End If

		ev_sub_msg = ""
		l = InStr(src, ".") + 1

		' card_type is the position of the second dot, or 0 when there is none. A device name is
		' looked up only for addresses with at least two dots.
		card_type = InStr(l, src, ".")

		s = ""

		If l < card_type Then
			s = r_device("devices", src, "Device")
		End If
		' Each prefix picks the table used for the "where" description, which is capped at 250
		' characters.
		Select Case Left(e, 2)
			Case "RO", "RI", "UC" 'Input 1-255 on Local Reader or Digital Point
				like_name = Left("" & r_device("devices", src, "Description"), 250)

				Select Case Left(e, 2)
					Case "RO"
						Select Case e
							Case "RO018", "RO017" 'Temp Code to allow com 14 to be used as a IS2000 Driver
								If cinfo <> "" Then
									ev_sub_msg = cinfo
								End If
							Case Else
								Pdat = event_time
								Padr = src
								pt_add = prgDate
								ev_sub_msg = R_Card(c, "Name", e, pt_add)
								' Events from a reader with a configured Event_Source are echoed
								' to that source's driver.
								source_dev_ad = r_device("devices", src, "Event_Source")
								If source_dev_ad <> "" Then
									source_cnr_gap = InStr(source_dev_ad, ".")
									source_dev_drv = CShort(Left(source_dev_ad, source_cnr_gap - 1))
									' The same variable is reused, now holding a sub-address
									' computed as Get_Sub * 2 + last digit − 1.
									source_cnr_gap = CShort(SystemHelper.IS2_Lib.Get_Sub(source_dev_ad) * 2 + Val("0" & Right(source_dev_ad, 1)) - 1)
									source_cnr_add = SystemHelper.IS2_Lib.Get_Cnr(source_dev_ad)

									'condition read in to stop driver 1 triggering outputs directly controlled by driver 1
									If source_dev_drv <> Driver_ID Then
										' Command 326 carries two fixed 16-character fields, each
										' padded with spaces or truncated: the event text, then
										' the card name.
										Send_Driver_Cmd(RemotePath & "\Drivers\" & source_dev_drv, "326 " & source_cnr_add & " " & source_cnr_gap & " 2 5 1 5 0 0 """ & Left(where_msg & Space(16), 16) & Left(ev_sub_msg & Space(16), 16) & """", source_cnr_add, "cmd")
									End If
								End If
						End Select
					Case "UC" 'Digital Point
						source_dev_ad = src
				End Select
				Select Case Val(Right(e, 3))
					' Only events whose numeric suffix falls within 3–17 or 26–43 trigger the
					' camera.
					Case 3 To 17, 26 To 43
						Call Trigger_Camera(src)
				End Select

			Case "IO", "II" 'Output 0-199 on a group 64-201
				like_name = Left("" & r_device("devices", src, "Description"), 250)

				Select Case e
					Case "IO002", "IO008", "IO009", "IO044"
						Call Trigger_Camera(src)
						io_time = SystemHelper.IS2_Lib.read_info("" & RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Command", False)
						If io_time <> "" Then

							' Repeat_Count and OFF_Time are each stored minus one, so 1 is added
							' before sending. A missing value reads as "0" and becomes 1.
							car_rpt_cnt = Val("0" & SystemHelper.IS2_Lib.read_info("" & RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Repeat_Count", False)) + 1
							io_on_time = SystemHelper.IS2_Lib.read_info("" & RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "ON_Time", False)
							io_off_time = Val("0" & SystemHelper.IS2_Lib.read_info("" & RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "OFF_Time", False)) + 1
							' Key "Address" is read first, then "Address1", "Address2" and so on,
							' stopping at the first empty numbered key. An empty plain "Address"
							' is skipped without ending the loop.
							For add_sub = 0 To 512
								add_pt = ""

								If add_sub = 0 Then
									add_pt = SystemHelper.IS2_Lib.read_info("" & RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address", False)
								Else
									add_pt = SystemHelper.IS2_Lib.read_info("" & RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address" & add_sub, False)
									If add_pt = "" Then
										Exit For
									End If
								End If

								If add_pt <> "" Then
									' The address is read as group.section.controller... with the
									' output number in the three digits after the first capital O.
									' For example, "5.2.3.O004" gives group 5, section "2",
									' controller 3, output 4, and point 3*16+4 = 52. That yields
									' "307 2 52 ..." sent to Drivers\5.
									source_cnr_gap = InStr(add_pt, ".")
									add_gp = CShort(Val("0" & Left(add_pt, source_cnr_gap - 1)))
									source_cnr_add = InStr(source_cnr_gap + 1, add_pt, ".")
									section_num_text = Mid(add_pt, source_cnr_gap + 1, Math.Abs(source_cnr_add - (source_cnr_gap + 1)))
									source_cnr_gap = InStr(source_cnr_add + 1, add_pt, ".")
									add_cnr = Mid(add_pt, source_cnr_add + 1, Math.Abs(source_cnr_gap - (source_cnr_add + 1)))
									source_cnr_gap = InStr(add_pt, "O")
									add_out = CShort(Val(Mid(add_pt, source_cnr_gap + 1, 3)))
									add_pt = Val(add_cnr) * 16 + add_out

									vCmdfile = RemotePath & "\Drivers\" & add_gp
									Call DriverCommands.DynScrn_Req(vCmdfile, "307 " & section_num_text & " " & add_pt & " " & io_time & " " & io_on_time & " " & io_off_time & " " & car_rpt_cnt)
								End If
							Next
						End If
				End Select

			Case "OO" 'Output 0-199 on a group 64-201
				like_name = Left("" & r_device("devices", src, "Description"), 250)

			Case "DO" 'Output 0-199 on a group 64-201
				like_name = Left("" & r_device("Sub_Controllers", src, "Description"), 250)

			Case "PO" 'Output 0-199 on a group 64-201
				like_name = Left("" & r_device("Controllers", src, "Description"), 250)

				Select Case e

					'Allow physical outputs to be run by time schedule
					Case "PO001", "PO002", "PO003"
						If StandAlone_Mode = 0 Then
							RS = New Recordset
							RS.ActiveConnection = DB_Hardware
							RS.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
							RS.LockType = ADODB.LockTypeEnum.adLockOptimistic
							RS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
							' Single quotes are doubled so that the event code and address can sit
							' inside the SQL string literals.
							RS.Open(SystemHelper.IS2_Lib.TSQL("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
							gbl_errnum = 0

							' gbl_errnum is reset before the loop, so any error recorded while
							' macros run stops the remaining triggers.
							Do While RS.EOF = False
								If gbl_errnum > 0 Then
									Exit Do
								End If
								tz_ofst = CShort(RS.Fields("time_schedule").Value)
								c2 = CShort(RS.Fields("macro_id").Value)
								' A macro runs only when its row's time schedule is currently
								' active.
								If SystemHelper.Chk_Time(tz_ofst) Then
									Execute_SysMacro(c2, src)
								End If
								RS.MoveNext()
							Loop

							RS.Close()
						End If
				End Select
			Case "HS" 'Output 0-199 on a group 64-201
				like_name = Left("" & r_driver("drivers", src, "Description"), 250)
				If like_name = "" Then
					like_name = UCase(SystemHelper.ComputerName)
				End If
				Select Case e
					Case "HS003"
						ev_sub_msg = cinfo
					Case Else
						ev_sub_msg = Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
				End Select
			Case "TS" 'Output 0-199 on a group 64-201
				like_name = Left("" & r_device("Controllers", src, "Description"), 250)
				If reg_ret = 0 Then
					reg_ret = SystemHelper.IS2_Lib.Region_Return(src)
				End If
				' c is read as a time-schedule number and resolved within the controller's region.
				ev_sub_msg = Left("" & r_timesched(CShort(Val(c)), reg_ret), 250)

				'PEOPLE COUNTER ADDITION
				Select Case Val(Right(e, 3))
					Case 1
						io_off_time = src
						' This reuses section_num_text from the address parsing at the top. The
						' secured-area string is left-padded with zeros to exactly 64 characters,
						' and the copy of src has its first dot replaced by "-".
						u_region_data = Right(StrDup(64, "0") & SystemHelper.IS2_Lib.GetSecuredAreas(Driver_ID, CShort(Val("0" & section_num_text))), 64)
						Mid(io_off_time, InStr(io_off_time, "."), 1) = "-"
				End Select
			Case "SE" 'Output 0-199 on a group 64-201
				like_name = Left("" & r_device("devices", src, "Description"), 250)
				If like_name = "" Then
					like_name = UCase(SystemHelper.ComputerName)
				End If
		End Select

		' Lookup failures abort before any e-mail or log output.
		If SystemHelper.Data_Error Then Exit Sub 'Code Added to get rid of Data Errors

		f_to = ""
		f_from = ""
		f_body = ""
		f_subject = ""
		f_to = r_event_desc(e, "Email")
		'START OF CODE FOR E-MAILING ALARMS AND EVENTS
		If f_to = "" Or f_to = "999" Then GoTo No_EventEmail_Address
		' The address must contain a dot and be longer than five characters; otherwise the e-mail
		' is silently skipped.
		If InStr(f_to, ".") And (Len(f_to) > 5) Then

			event_time = Replace(prgDate, "'", "")
			event_time = Replace(event_time, "-", "")
			event_time = Replace(event_time, "#", "")

			' Removing quotes, dashes and hashes turns either form of prgDate into "yyyyMMdd
			' HH:mm:ss". The month digits are parsed as a throwaway date only to get the
			' abbreviated month name, rebuilding "MMM dd, yyyy  HH:mm:ss".
			event_time = Format(Date.Parse(Mid(event_time, 5, 2) & "/" & Mid(event_time, 5, 2) & _
						"/2019"), "MMM") & " " & Mid(event_time, 7, 2) & ", " & _
						Left(event_time, 4) & "  " & Right(event_time, 8)
			f_from = SystemHelper.IS2_Lib.ReadSys1("EMail", "From")
			f_subject = where_msg & ": " & like_name
			' Body lines end with the literal marker "~vbcrlf~" rather than real line breaks, and
			' labels use HTML bold tags.
			f_body = "<b>Date:</b> " & event_time & "~vbcrlf~"
			If reg_ret = 0 Then
				reg_ret = SystemHelper.IS2_Lib.Region_Return(src)
			End If
			If reg_ret > 0 Then
				f_body = f_body & "<b>Controller Group " & reg_ret & ":</b> " & RegDesc(reg_ret) & "~vbcrlf~"
			End If
			f_body = f_body & "<b>Address:</b> " & src & "~vbcrlf~"
			f_body = f_body & "<b>Where:</b> " & like_name & "~vbcrlf~"
			f_body = f_body & "<b>Event:</b> " & where_msg & "~vbcrlf~"
			If ev_sub_msg <> "" Then
				f_body = f_body & "<b>Name:</b> " & ev_sub_msg & "~vbcrlf~"
			End If
			alarm_msg = ""
			alarm_msg = r_event_desc(e, "Alarm_Message")
			If alarm_msg <> "" Then
				f_body = f_body & "<b>Message:</b> " & alarm_msg & "~vbcrlf~"
			End If

			' The request is written as an INI-style file in RemotePath, under section OS, and
			' handed to is2_shell. The launch is hidden and this code does not wait for it.
			fname = SystemHelper.ComputerName & "_email" & SystemHelper.IS2_Lib.lastmod() & ".IS2"

			r = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & fname)
			r = WritePrivateProfileString("OS", "To", f_to, RemotePath & "\" & fname)
			r = WritePrivateProfileString("OS", "Subject", f_subject, RemotePath & "\" & fname)
			r = WritePrivateProfileString("OS", "Body", f_body, RemotePath & "\" & fname)

			r = Shell(RemotePath & "\is2_shell " & fname, AppWinStyle.Hide, False)
		End If

No_EventEmail_Address:
		'END OF CODE FOR E-MAILING ALARMS AND EVENTS

		Select Case lt
			' The e-mail step above has already run regardless of lt. Values outside the listed
			' cases produce no further output.
			Case 0
				Exit Sub

			Case 1 To 99
				Call II_LogEvent(t_log, src, lt, tslog, s, e, where_msg, reg_ret, Alarm_addr, c, like_name, ev_sub_msg, q1)
				Call II_LogAlarm(card_type, t_log, src, lt, tslog, s, e, where_msg, reg_ret, Alarm_addr, c, like_name, ev_sub_msg, q1)
			' Cases 101 and 103 run the same pair of calls.
			Case 101 'Stay on Event Log Only (No popup)
				Call II_LogEvent(t_log, src, lt, tslog, s, e, where_msg, reg_ret, Alarm_addr, c, like_name, ev_sub_msg, q1)
				Call II_DisplayEvent(where_msg, reg_ret, t_log, e, src, ev_sub_msg, prgDate, like_name, c)
			Case 102
				Call II_LogEvent(t_log, src, lt, tslog, s, e, where_msg, reg_ret, Alarm_addr, c, like_name, ev_sub_msg, q1)
			Case 103
				Call II_LogEvent(t_log, src, lt, tslog, s, e, where_msg, reg_ret, Alarm_addr, c, like_name, ev_sub_msg, q1)
				Call II_DisplayEvent(where_msg, reg_ret, t_log, e, src, ev_sub_msg, prgDate, like_name, c)

			' This range writes to all three outputs.
			Case 111 To 208
				Call II_LogEvent(t_log, src, lt, tslog, s, e, where_msg, reg_ret, Alarm_addr, c, like_name, ev_sub_msg, q1)
				Call II_LogAlarm(card_type, t_log, src, lt, tslog, s, e, where_msg, reg_ret, Alarm_addr, c, like_name, ev_sub_msg, q1)
				Call II_DisplayEvent(where_msg, reg_ret, t_log, e, src, ev_sub_msg, prgDate, like_name, c)
			Case 999
				Call err_Log("Data Error occured in I_Logevent case 999")
		End Select

		Exit Sub

err_I_logevent:
		errName = "err_I_logevent"
		If file_is_open Then
			FileClose(file_out)
		End If
		Call show_err(errName & ":  " & Err.Description)

		' When existing is empty, execution resumes at the statement after the failure, so a
		' failing step is skipped rather than ending the call. Otherwise only error 57097 resumes;
		' any other error is logged and the routine ends.
		If existing <> "" Then
			Select Case Err.Number
				Case 57097
					Resume Next
			End Select
			Call err_Log("Data Error occured in I_Logevent error handler")
		Else
			Resume Next
		End If

	End Sub


	''' <summary>
	''' SQLd receives prgDate with its # or ' delimiters still attached, and it becomes the first
	''' field of the line.
	''' </summary>
	Public Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String, ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String, ByVal c As String)

		Dim HostName As String
		Dim out_line As String
		Dim like_name As String
		Dim card_ad As String

		ED = RTrim(LTrim(ED))

		' The region is looked up only when the caller has not supplied one and src looks like a
		' dotted address.
		If RegRet = 0 And InStr(src, ".") > 0 Then
			RegRet = SystemHelper.IS2_Lib.Region_Return(src)
		End If
		' The outer Left(…, 200) has no effect, so both card_ad and like_name are capped at 50
		' characters.
		card_ad = Left(Left(ad, 50), 200)

		like_name = Left(Left(n, 50), 200)
		If RegRet > 0 Then
			HostName = RegDesc(RegRet)
		Else
			HostName = ""
		End If
		' Fields are tab-separated, and ";~~^EVENT^~~;" marks the line as an event. The code is
		' left-padded with zeros to five characters, and longer codes keep only their last five.
		out_line = SQLd & Chr(9) & t & Chr(9) & HostName & Chr(9) & src & Chr(9) & card_ad & Chr(9) & ";~~^EVENT^~~;" & Chr(9) & like_name & Chr(9) & c & Chr(9) & " " & Chr(9) & Right("00000" & e, 5)

		' The flag is checked again here because this routine can also be called directly.
		If SystemHelper.Data_Error Then Exit Sub
		SystemHelper.IS2_Lib.Write_EventMan(out_line)

	End Sub
End Module
