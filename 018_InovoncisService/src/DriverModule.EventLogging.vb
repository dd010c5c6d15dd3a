' Builds and dispatches one event record for the driver. I_logevent takes an event code, a dotted
' source address, a card or value field and a log type. It first works out a timestamp, a
' description and the user who raised the event. Then a branch keyed on the two-letter event
' prefix looks up the location and name text and runs side actions: camera triggers, relay
' commands, trigger macros and messages to other drivers. If a recipient is configured, it writes
' an email request file. Finally the II_ routines log, alarm or display the event, depending on
' the log type.
Partial Module DriverModule


	''' <summary>
	''' ddt is either "0", empty or a "Mmm dd, yyyy  HH:mm:ss" string. If it is "0" or empty, the
	''' current time is used. src is a dotted address, e is a five-character event code and lt picks
	''' which of logging, alarming and display run.
	''' </summary>
	Public Sub I_logevent(ddt As String, ByRef src As String, e As String, c As String, Optional ByRef lt As Short = 0, Optional cinfo As String = "")
		On Error GoTo err_I_logevent
		Dim n As String
		Dim b4 As String
		Dim p2, user, cccc As String
		Dim yr As Short
		Dim t As String
		Dim ev_desc As String
		Dim ft As String
		Dim rtrnval As Double
		Dim o_add, c_add As String
		Dim MDT As String
		Dim it1, ss1, ss2 As Short
		Dim da1, da2, dpos As Short
		Dim Area_Control As String
		Dim vf2, ds As Short
		Dim sd As String
		Dim ld_ai As String
		Dim ajb As Boolean
		Dim h_date, cal1, cal2 As String
		Dim xm() As String
		Dim z1, z2, cr, cr1, do_loc, C1, Region_Control, Path, cmd, m As String
		Dim region As Short
		Dim od, u2, z, It As String

		' Lookups set Data_Error, and the check after the prefix branch reads it, so it must start
		' out False.
		SystemBridge.Data_Error = False

		h_date = ddt

		Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)

		region = 0
		user = Driver_ID

		Select Case e
			Case "HS001", "HS002"
				' HS-001 - Started Server, all controllers running 
				' HS-002 - Started Server, one or more controllers are not running
			Case Else
				' C1 is the text between the first and second dots of src. For "3.12.4", da1=2 and
				' da2=5, so C1="12" and user becomes Driver_ID & ".12". Math.Abs keeps the length
				' positive when there is no second dot.
				da1 = InStr(src, ".")
				da2 = InStr(da1 + 1, src, ".")
				C1 = Mid(src, da1 + 1, Math.Abs(da2 - (da1 + 1)))
				user = Driver_ID & "." & C1
		End Select


		Select Case e
			Case "RO018", "RO017", "RO050"
				'Read cards on out controller with no door relay and reader out 2
				'Set 17 Read cards on reader out controller without a door relay
				'Set 50 Read cards on reader without door sense
				n = cinfo
			Case Else
				n = "" & m_data.res_event_desc(e)

		End Select
		' Splitting "Mmm dd, yyyy  HH:mm:ss" on spaces gives the month name, "dd," and the year.
		' z2 takes the day digits plus the year, and the month number is put in front, giving
		' MMddyyyy. cr keeps the last eight characters; "13:45:30" becomes cr1 "1345.30".
		If h_date <> "0" And h_date <> "" Then
			xm = Split(h_date)
			z2 = Left(xm(1), 2) & xm(2)
			cr = Right(h_date, 8)
			cr1 = Left(cr, 2) & Mid(cr, 4, 2) & "." & Right(cr, 2)

			Select Case Mid(h_date, 1, 3)
				Case "Jan"
					z2 = "01" & z2
				Case "Feb"
					z2 = "02" & z2
				Case "Mar"
					z2 = "03" & z2
				Case "Apr"
					z2 = "04" & z2
				Case "May"
					z2 = "05" & z2
				Case "Jun"
					z2 = "06" & z2
				Case "Jul"
					z2 = "07" & z2
				Case "Aug"
					z2 = "08" & z2
				Case "Sep"
					z2 = "09" & z2
				Case "Oct"
					z2 = "10" & z2
				Case "Nov"
					z2 = "11" & z2
				Case "Dec"
					z2 = "12" & z2
			End Select
		Else
			If ZULU_Time = 0 Then
				cr = Now.ToString("HH:mm:ss")
				cr1 = Now.ToString("HHmm")
				cr1 = Replace(cr1, ",", ".")
				z2 = Now.ToString("MMddyyyy")
				h_date = Now.ToString("MMM dd, yyyy") & "  " & cr
			Else
				GmtOffset = Get_GMT()
				cr = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss")
				cr1 = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HHmm")
				cr1 = Replace(cr1, ",", ".")
				z2 = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MMddyyyy")
				h_date = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MMM dd, yyyy") & "  " & cr
			End If

		End If

		' cccc reorders MMddyyyy into yyyyMMdd. With UK_Date 1, z2 becomes ddMMyyyy; with 2, it
		' becomes yyyyMMdd; otherwise it stays MMddyyyy.
		cccc = Right(z2, 4) & Left(z2, 2) & Mid(z2, 3, 2)
		Select Case UK_Date
			Case 1
				z2 = Mid(z2, 3, 2) & Left(z2, 2) & Right(z2, 4)
			Case 2
				z2 = cccc
		End Select

		' SQL Server takes quoted literals. The other branch builds #yyyy-MM-dd# literals, with
		' the time added for cccc. ft keeps only the date.
		If SQL_Server Then
			ft = "'" & cccc & "'"
			cccc = "'" & cccc & " " & cr & "'"
		Else
			ft = "#" & Left(cccc, 4) & "-" & Mid(cccc, 5, 2) & "-" & Right(cccc, 2) & "#"
			cccc = "#" & Left(cccc, 4) & "-" & Mid(cccc, 5, 2) & "-" & Right(cccc, 2) & " " & cr & "#"
		End If

		p2 = ""

		' z1 is read only when src has a second dot with at least one character after the first
		' dot, so yr is less than dpos.
		yr = InStr(src, ".") + 1
		dpos = InStr(yr, src, ".")
		z1 = ""
		If yr < dpos Then z1 = m_data.r_device("devices", src, "Device")

		Select Case Left(e, 2)
			Case "RO", "RI", "UC"
				' card reader events 
				do_loc = Left((m_data.r_device("devices", src, "Description")), 250)

				Select Case Left(e, 2)
					Case "RO"
						Select Case e
							Case "RO018", "RO017"
								'Read cards on out controller with no door relay and reader out 2
								'Set 17 Read cards on reader out controller without a door relay
								If cinfo <> "" Then p2 = cinfo
							Case Else
								Pdat = h_date
								Padr = src
								sd = cccc
								p2 = m_data.R_Card(c, "Name", e, sd)
								Area_Control = m_data.r_device("devices", src, "Event_Source")
								If Area_Control <> "" Then
									it1 = InStr(Area_Control, ".")
									da1 = Left(Area_Control, it1 - 1)
									' The channel index is twice the sub value plus the last digit
									' of Area_Control, minus one. Sub 3 with a final digit of 2
									' gives 7.
									it1 = (SystemBridge.IS2_Lib.get_sub(Area_Control) * 2) + (Val("0" & Right(Area_Control, 1))) - 1
									da2 = SystemBridge.IS2_Lib.Get_Cnr(Area_Control)
									If da1 <> Driver_ID Then
										' Only area controls owned by another driver get this
										' command. Its text is the description and the name, each
										' padded or cut to 16 characters.
										Send_Driver_Cmd(RemotePath & "\Drivers\" & da1, "326 " & da2 & " " & it1 & " 2 5 1 5 0 0 """ & Left(n & Space(16), 16) & Left(p2 & Space(16), 16) & """", da2, "cmd")
									End If
								End If
						End Select

					Case "UC"
						Area_Control = src
				End Select
				' Reader events numbered 3 to 17 and 26 to 43 fire the camera tied to src.
				Select Case Val(Right(e, 3))
					Case 3 To 17, 26 To 43
						Call Trigger_Camera(src)
				End Select

			Case "IO", "II"
				' in/out push button relayactivate
				do_loc = Left(m_data.r_device("devices", src, "Description"), 250)

				Select Case e
					Case "IO002", "IO008", "IO009", "IO044"
						Call Trigger_Camera(src)
						' On Off Cycle click event 
						cmd = SystemBridge.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Command")
						If cmd <> "" Then
							' The repeat count and OFF time are sent one higher than stored. The
							' ON time is passed on as read.
							t = Val("0" & SystemBridge.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Repeat_Count")) + 1
							o_add = SystemBridge.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "ON_Time")
							c_add = Val("0" & SystemBridge.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "OFF_Time")) + 1

							' Address, then Address1 up to Address512, are read in turn. The loop
							' stops at the first empty numbered key.
							For it1 = 0 To 512
								b4 = ""

								If it1 = 0 Then
									b4 = SystemBridge.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address")
								Else
									b4 = SystemBridge.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address" & it1)
									If b4 = "" Then Exit For
								End If
								If b4 <> "" Then
									da1 = InStr(b4, ".")
									' An address such as "2.5.3.O004" splits into driver 2,
									' controller "5" and region 3. The three digits after "O" give
									' output 4. The output number becomes 3*16+4=52, so command
									' 307 goes to controller 5, output 52.
									ds = CShort(Val("0" & Left(b4, da1 - 1)))
									da2 = InStr(da1 + 1, b4, ".")
									C1 = Mid(b4, da1 + 1, Math.Abs(da2 - (da1 + 1)))
									da1 = InStr(da2 + 1, b4, ".")
									Region_Control = Mid(b4, da2 + 1, Math.Abs(da1 - (da2 + 1)))
									da1 = InStr(b4, "O")
									da2 = CShort(Val(Mid(b4, da1 + 1, 3)))
									b4 = (Val(Region_Control) * 16) + da2
									Path = RemotePath & "\Drivers\" & ds
									PanelLink.DynScrn_Req(Path, "307 " & C1 & " " & b4 & " " & cmd & " " & o_add & " " & c_add & " " & t)
								End If

							Next it1

						End If
				End Select
			Case "OO"
				' Output 
				do_loc = Left((m_data.r_device("devices", src, "Description")), 250)
			Case "DO"
				do_loc = Left((m_data.r_device("Sub_Controllers", src, "Description")), 250)
			Case "PO"
				do_loc = Left((m_data.r_device("Controllers", src, "Description")), 250)
				Select Case e
					Case "PO001", "PO002", "PO003"
						If StandAlone_Mode = 0 Then
							Dim Rs_M3 As New ADODB.Recordset
							Rs_M3.ActiveConnection = DB_Hardware
							Rs_M3.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
							Rs_M3.LockType = ADODB.LockTypeEnum.adLockOptimistic
							Rs_M3.CursorLocation = ADODB.CursorLocationEnum.adUseClient
							' Quotes are doubled before being put into the SQL text. Each matching
							' trigger runs its macro only while its time schedule is active.
							Rs_M3.Open(SystemBridge.IS2_Lib.tsql("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
							gbl_errnum = 0
							Do While Rs_M3.EOF = False
								' A nonzero gbl_errnum stops the loop; it is reset just before the
								' loop starts.
								If gbl_errnum > 0 Then Exit Do
								ss1 = Rs_M3.Fields("time_schedule").Value
								ss2 = Rs_M3.Fields("macro_id").Value
								If SystemBridge.Chk_Time(ss1) = True Then
									Execute_SysMacro(ss2, src)
								End If
								Rs_M3.MoveNext()
							Loop

							Rs_M3.Close()

						End If
				End Select

			Case "HS"
				do_loc = Left((m_data.r_driver("drivers", src, "Description")), 250)
				If do_loc = "" Then do_loc = UCase(SystemBridge.ComputerName)
				Select Case e
					Case "HS003"
						p2 = cinfo
					Case Else
						' For startup events, the name field holds the driver name and its
						' major.minor.revision version.
						p2 = Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
				End Select


			Case "TS"
				do_loc = Left((m_data.r_device("Controllers", src, "Description")), 250)
				If region = 0 Then region = m_data.Region_Return(src)
				p2 = Left((m_data.r_timesched(Val(c), region)), 250)
				Select Case Val(Right(e, 3))
					Case 1
						MDT = src
						' cal1 left-pads the secured-area string with zeros and keeps the last 64
						' characters. MDT is src with its first dot turned into "-".
						cal2 = StrDup(64, "0")

						cal1 = Right(cal2 & SystemBridge.IS2_Lib.GetSecuredAreas(Driver_ID, Val("0" & C1)), 64)
						Mid(MDT, InStr(MDT, "."), 1) = "-"
				End Select

			Case "SE"
				do_loc = Left((m_data.r_device("devices", src, "Description")), 250)
				If do_loc = "" Then do_loc = UCase(SystemBridge.ComputerName)
				Select Case e
					Case "SE015"
						'UPS 
						p2 = "Temperature=" & c
						' The per-device email recipient comes from a table named "devices" plus
						' the middle segment of src. If it is set, it replaces the event's default
						' Email entry.
						ld_ai = m_data.r_devicel("devices" & Mid(src, yr, dpos - yr), src, e & "-Email")
				End Select

			Case Else
		End Select
		' If any lookup above flagged a data error, the method returns before any email or
		' logging.
		If SystemBridge.Data_Error = True Then Exit Sub

		'Email Events
		od = ""
		u2 = ""
		z = ""
		It = ""

		If ld_ai = "" Then
			od = m_data.r_event_desc(e, "Email")
		Else
			od = ld_ai
		End If

		' "999" turns mail off. The test needs a dot in the recipient and a length over five.
		If od <> "" And od <> "999" Then
			If (InStr(od, ".") And Len(od) > 5) <> 0 Then
				' The yyyy-MM-dd time literal is stripped back to digits and rebuilt as "Mmm dd,
				' yyyy  HH:mm:ss". The month name is parsed from the month digits.
				h_date = Replace(cccc, "'", "")
				h_date = Replace(h_date, "-", "")
				h_date = Replace(h_date, "#", "")
				h_date = Format(Date.Parse(Mid(h_date, 5, 2) & "/" & Mid(h_date, 5, 2) & "/2019"), "MMM") & " " &
						  Mid(h_date, 7, 2) & ", " & Left(h_date, 4) _
							& "  " & Right(h_date, 8)

				u2 = SystemBridge.IS2_Lib.ReadSys1("EMail", "From")
				It = n & ": " & do_loc
				' Body lines are joined with "~vbcrlf~" markers, not real line breaks.
				z = "<b>Date:</b> " & h_date & "~vbcrlf~"
				If region = 0 Then region = SystemBridge.IS2_Lib.Region_Return(src)
				If region > 0 Then z = z & "<b>Controller Group " & region & ":</b> " & RegDesc(region) & "~vbcrlf~"
				z = z & "<b>Address:</b> " & src & "~vbcrlf~"
				z = z & "<b>Where:</b> " & do_loc & "~vbcrlf~"
				z = z & "<b>Event:</b> " & n & "~vbcrlf~"
				If p2 <> "" Then z = z & "<b>Name:</b> " & p2 & "~vbcrlf~"
				ev_desc = ""

				ev_desc = m_data.r_event_desc(e, "Alarm_Message")
				If ev_desc <> "" Then z = z & "<b>Message:</b> " & ev_desc & "~vbcrlf~"

				' Each request gets its own file name from lastmod. The OS section is written,
				' then is2_shell is started hidden, without waiting for it.
				o_add = SystemBridge.ComputerName & "_email" & SystemBridge.IS2_Lib.lastmod() & ".IS2"

				rtrnval = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & o_add)
				rtrnval = WritePrivateProfileString("OS", "To", od, RemotePath & "\" & o_add)
				rtrnval = WritePrivateProfileString("OS", "Subject", It, RemotePath & "\" & o_add)
				rtrnval = WritePrivateProfileString("OS", "Body", z, RemotePath & "\" & o_add)
				rtrnval = Shell(RemotePath & "\is2_shell " & o_add, AppWinStyle.Hide, False)
			End If
		End If


		' lt 0 does nothing. 1–99 log and alarm, 101 and 103 log and display, and 102 only logs.
		' 111–208 log, alarm and display. 999 records a data error.
		Select Case lt


			Case 0
			Case 1 To 99
				Call II_LogEvent(cr, src, lt, cr1, z1, e, n, region, user, c, do_loc, p2, ft)
				Call II_LogAlarm(dpos, cr, src, lt, cr1, z1, e, n, region, user, c, do_loc, p2, ft)
			Case 101
				'Display with no log entry
				Call II_LogEvent(cr, src, lt, cr1, z1, e, n, region, user, c, do_loc, p2, ft)
				Call II_DisplayEvent(n, region, cr, e, src, p2, cccc, do_loc, c)
			Case 102
				'Log entry with no display 
				Call II_LogEvent(cr, src, lt, cr1, z1, e, n, region, user, c, do_loc, p2, ft)
			Case 103
				'Log entry and display all login no screen
				Call II_LogEvent(cr, src, lt, cr1, z1, e, n, region, user, c, do_loc, p2, ft)
				Call II_DisplayEvent(n, region, cr, e, src, p2, cccc, do_loc, c)
			Case 999
				err_Log("Data Error occured in I_Logevent case 999")
			Case 111 To 208
				'Log entry and alarm and do login no screen
				Call II_LogEvent(cr, src, lt, cr1, z1, e, n, region, user, c, do_loc, p2, ft)
				Call II_LogAlarm(dpos, cr, src, lt, cr1, z1, e, n, region, user, c, do_loc, p2, ft)
				Call II_DisplayEvent(n, region, cr, e, src, p2, cccc, do_loc, c)
		End Select

		Exit Sub
err_I_logevent:
		errName = "err_I_logevent"
		If ajb Then FileClose(vf2)
		show_err(errName + ":  " + Err.Description)
		' m is empty unless set elsewhere in the method, so in that case the handler resumes at
		' the statement after the failing one.
		If m <> "" Then
			Select Case Err.Number
				Case 57097
					Resume Next
				Case Else
					err_Log("Data Error occured in I_Logevent error handler")
			End Select
		Else
			Resume Next
		End If
	End Sub


End Module
