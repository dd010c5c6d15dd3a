' Writes the rows of one macro for one controller into a command file in the driver's Commands
' folder. The code parses the "controller.loop" address and checks that the controller row exists
' with one of four controller types. It then writes a header line and one "118 ..." line per macro
' row into a local temp file, translating each row by its command code. Finally it copies the file
' to the driver folder and deletes the temp copy, updating the download meter along the way.
' Cancellation is checked after each row, and errors go to the handler at the end.
Imports ChilkatDotNet45
Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class LibFunctions
	''' <summary>
	''' SCP_ADR is read as "controller.loop" and MCID is the macro id, which is put into every line
	''' and into the temp file name.
	''' </summary>
	Sub Is_macros(ByVal SCP_ADR As String, ByVal MCID As Short)

		'write the macro commands of a specific controller to the driver's command folder
		Dim hrdrs_macro As Recordset
		Dim hrdrs_dev As Recordset
		On Error GoTo L2
		Dim cmd, tmpfn As String
		Dim fn As Short
		Dim st_date As Double
		Dim slash As Short
		Dim mac_addr As String
		Dim array_index As Short
		Dim cmd_index, cmd_line_no As Short
		Dim CMD_Type As Short
		Dim decnt As Short
		Dim momentaryTime As Short
		Dim msec100 As Short
		Dim spa_address As String
		Dim controller_id, lp_index As Short
		Dim hwtest As Single
		Dim tmpdir As String
		' "5.2" gives slash=2, controller_id=5 and lp_index=2; the "0" prefix makes an empty part
		' evaluate to 0 rather than fail in Val.
		slash = InStr(SCP_ADR, ".")
		controller_id = Val("0" & Left(SCP_ADR, slash - 1))
		lp_index = Val("0" & Mid(SCP_ADR, slash + 1))
		hrdrs_dev = New Recordset
		With hrdrs_dev
			.ActiveConnection = DB_Hardware
			.CursorType = CursorTypeEnum.adOpenForwardOnly
			.LockType = LockTypeEnum.adLockOptimistic
			.CursorLocation = CursorLocationEnum.adUseClient
			' The address is rebuilt from the parsed numbers, so an input such as "05.02" matches
			' rows stored as "5.2".
			.Open(TSQL("select * from controllers where address = '" & controller_id & "." & lp_index & "' and (controller_type = '12000' or controller_type = '16000' or controller_type = '19000' or controller_type = '18000')"))
		End With
		' If no controller of the listed types matches, no file is written, and control goes
		' straight to the cleanup below.
		If hrdrs_dev.EOF <> True Then ' 2001 mods (check for any PLC controllers)
			hrdrs_macro = New Recordset
			With hrdrs_macro
				.ActiveConnection = DB_Hardware
				.CursorType = CursorTypeEnum.adOpenForwardOnly
				.LockType = LockTypeEnum.adLockOptimistic
				.CursorLocation = CursorLocationEnum.adUseClient
				.Open(TSQL("select * from drivers WHERE driver_id = " & controller_id))
			End With
			' This is the destination root; the finished file lands in its Commands subfolder.
			tmpdir = RemotePath & "\Drivers\" & controller_id
			st_date = 0
			fn = FreeFile()
			' The temp name combines the computer name, MCID and RandNum, so separate runs and
			' macros write to separate local files.
			tmpfn = LocalPath & "\" & ComputerName & MCID & "mac" & RandNum & ".tmp"
			FileOpen(fn, tmpfn, OpenMode.Output)
			' The header is written while st_date is still 0, before lastmod is called; only the
			' lines after it carry lastmod's value.
			PrintLine(fn, "118" & " " & st_date & " " & lp_index & " " & MCID & " 0")
			DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31914) & " (" & controller_id & "." & lp_index & ")"
			' This value goes into every command line below and also starts the destination file
			' name.
			st_date = lastmod()
			hrdrs_macro.Close()
			hrdrs_macro = New Recordset
			With hrdrs_macro
				.ActiveConnection = DB_Hardware
				.CursorType = CursorTypeEnum.adOpenForwardOnly
				.LockType = LockTypeEnum.adLockOptimistic
				.CursorLocation = CursorLocationEnum.adUseClient
				.Open(TSQL("SELECT * FROM macros where controller_address = '" & controller_id & "." & lp_index & "' and macro_id = " & MCID))
			End With
			' With no macro rows, the file holds only the header but is still copied below.
			If hrdrs_macro.EOF <> True Then
				hwtest = 0.33333334
				DLMeter_Val(hwtest)
				gbl_errnum = 0
				While hrdrs_macro.EOF <> True
					' If db_err_proc reports a database error, the partial temp file is deleted
					' and nothing is copied.
					If db_err_proc() Then
						FileClose(fn)
						Kill(tmpfn)
						hide_ani()
						Exit Sub
					End If
					' action_prefix is an offset added to each case's base code; for example,
					' prefix 0 with command 2 writes code 2.
					array_index = Val("0" & hrdrs_macro.Fields("action_prefix").Value)
					' "" & turns a Null field into an empty string, so the comparison below never
					' sees Null.
					mac_addr = "" & hrdrs_macro.Fields("Address").Value
					If mac_addr <> "" Then
						' spa_address is the text between the second and third dots; "5.2.3.I04"
						' gives dots at positions 2, 4 and 6, so the value is 3. An address with
						' fewer dots keeps the 0 set here.
						slash = InStr(mac_addr, ".")
						spa_address = 0
						If slash <> 0 Then
							slash = InStr(slash + 1, mac_addr, ".")
							Dim dotsl As Short
							dotsl = InStr(slash + 1, mac_addr, ".")
							If slash > 0 And dotsl > 0 Then
								spa_address = Val(Mid(mac_addr, slash + 1, dotsl - 1 - slash))
							End If
						End If
					End If
					CMD_Type = hrdrs_macro.Fields("command").Value
					Select Case CMD_Type
						Case 0, 1
							' The point number is up to four characters after the first "I". Each
							' spa spans 16 points, so "5.2.3.I04" gives 3*16+4 = 52.
							slash = Val(Mid(mac_addr, InStr(mac_addr, "I") + 1, 4))
							cmd_index = CInt(spa_address * 16 + slash)

                            Dim cmdDPN05 As String = "118 {0} {1} {2} {3} {4} {5} {6}"
                            cmd = String.Format(cmdDPN05, CStr(st_date), lp_index.ToString(), MCID.ToString(), (1 + array_index).ToString(), lp_index.ToString(), cmd_index.ToString(), CMD_Type.ToString())
							PrintLine(fn, cmd)
						Case 2
							' Outputs use the same 16-per-spa numbering, read after the "O" in the
							' address.
							slash = Val(Mid(mac_addr, InStr(mac_addr, "O") + 1, 4))
							cmd_index = CInt(spa_address * 16 + slash)
							' A property1 of 0 means the time comes from the device row instead,
							' halved and truncated; for example, a device value of 7 gives 3.
							momentaryTime = hrdrs_macro.Fields("property1").Value
							If momentaryTime = 0 Then
								Dim rs As Recordset
								rs = New Recordset
								With rs
									.ActiveConnection = DB_Hardware
									.CursorType = CursorTypeEnum.adOpenForwardOnly
									.LockType = LockTypeEnum.adLockOptimistic
									.CursorLocation = CursorLocationEnum.adUseClient
									.Open(TSQL("select * from devices where address = '" & mac_addr.Replace("'", "''") & "'"))
								End With
								momentaryTime = Int(Val("0" & rs.Fields("momentary_time").Value) / 2)
								rs.Close()
							End If

                            ' The fixed field 3 follows the point index, then the momentary time,
                            ' then two zeros.
                            Dim cmdDPN04 As String = "118 {0} {1} {2} {3} {4} {5} 3 {6} 0 0"
                            cmd = String.Format(cmdDPN04, CStr(st_date), lp_index.ToString(), MCID.ToString(), (2 + array_index).ToString(), lp_index.ToString(), cmd_index.ToString(), momentaryTime.ToString())
							PrintLine(fn, cmd)
						Case 3, 4
							slash = Val(Mid(mac_addr, InStr(mac_addr, "O") + 1, 4))
							cmd_index = CInt(spa_address * 16 + slash)
							' Codes 3 and 4 share an index calculation and differ only in the
							' fixed field: 2 for code 3 and 1 for code 4.
							Select Case CMD_Type
								Case 3

                                    Dim cmdDPN03 As String = "118 {0} {1} {2} {3} {4} {5} 2 0 0 0"
                                    cmd = String.Format(cmdDPN03, CStr(st_date), lp_index.ToString(), MCID.ToString(), (2 + array_index).ToString(), lp_index.ToString(), cmd_index.ToString())
								Case 4

                                    Dim cmdDPN02 As String = "118 {0} {1} {2} {3} {4} {5} 1 0 0 0"
                                    cmd = String.Format(cmdDPN02, CStr(st_date), lp_index.ToString(), MCID.ToString(), (2 + array_index).ToString(), lp_index.ToString(), cmd_index.ToString())
							End Select
							PrintLine(fn, cmd)
						Case 5 To 12
							' Readers are numbered from "R" minus one, two per spa; spa 3 with
							' "R2" gives 3*2+1 = 7. Abs(CMD_Type-4) maps codes 5 to 12 onto 1 to
							' 8.
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4)) - 1
							cmd_line_no = CInt(spa_address * 2 + slash)

                            Dim cmdDPN01 As String = "118 {0} {1} {2} {3} {4} {5} {6}"
                            cmd = String.Format(cmdDPN01, CStr(st_date), lp_index.ToString(), MCID.ToString(), (3 + array_index).ToString(), lp_index.ToString(), cmd_line_no.ToString(), Abs(CMD_Type - 4))
							PrintLine(fn, cmd)
						Case 13

                            Dim cmdDPN00 As String = "118 {0} {1} {2} {3} {4}"
                            ' property1 is the only argument, after base code 127 plus the offset.
                            cmd = String.Format(cmdDPN00, CStr(st_date), lp_index.ToString(), MCID.ToString(), (127 + array_index).ToString(), Val("0" & hrdrs_macro.Fields("property1").Value))
							PrintLine(fn, cmd)
						Case 14

                            Dim cmdDPN999 As String = "118 {0} {1} {2} 7 {3} {4} {5}"
                            ' This case ignores action_prefix and uses fixed code 7, with the
                            ' numeric value of the whole address field and property2.
                            cmd = String.Format(cmdDPN999, CStr(st_date), lp_index.ToString(), MCID.ToString(), lp_index.ToString(), Val("0" & hrdrs_macro.Fields("address").Value), Val("0" & hrdrs_macro.Fields("property2").Value))
							PrintLine(fn, cmd)
						Case 15
							slash = Val(Mid(mac_addr, InStr(mac_addr, "O") + 1, 4))
							cmd_index = CInt(spa_address * 16 + slash)
							momentaryTime = hrdrs_macro.Fields("property1").Value
							msec100 = Val("0" & hrdrs_macro.Fields("property2").Value)
							decnt = Val("0" & hrdrs_macro.Fields("property3").Value)

                            ' Mode 4 carries three timing values from property1, property2 and
                            ' property3, with blank values 2 and 3 treated as 0.
                            Dim cmdDPN015 As String = "118 {0} {1} {2} {3} {4} {5} 4 {6} {7} {8}"
                            cmd = String.Format(cmdDPN015, CStr(st_date), lp_index.ToString(), MCID.ToString(), (2 + array_index).ToString(), lp_index.ToString(), cmd_index.ToString(), momentaryTime.ToString(), msec100.ToString(), decnt.ToString())
							PrintLine(fn, cmd)
						Case 16, 17
							' This maps 16 to 0 and 17 to 1. The raw address string is written,
							' not a computed index.
							CMD_Type = Abs(16 - CMD_Type)

                            Dim cmdDPN014 As String = "118 {0} {1} {2} {3} {4} {5} 2 {6}"
                            cmd = String.Format(cmdDPN014, CStr(st_date), lp_index.ToString(), MCID.ToString(), (14 + array_index).ToString(), lp_index.ToString(), mac_addr, CMD_Type.ToString())
							PrintLine(fn, cmd)
						Case 18
							' Unlike the other reader cases, no one is subtracted here, so "R2" on
							' spa 3 gives 8.
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4))
							cmd_line_no = CInt(spa_address * 2 + slash)

                            Dim cmdDPN017 As String = "118 {0} {1} {2} {3} {4} {5}"
                            cmd = String.Format(cmdDPN017, CStr(st_date), lp_index.ToString(), MCID.ToString(), (18 + array_index).ToString(), lp_index.ToString(), cmd_line_no.ToString())
							PrintLine(fn, cmd)
						Case 20, 21
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4)) - 1
							cmd_line_no = CInt(spa_address * 2 + slash)

                            Dim cmdDPN07343 As String = "118 {0} {1} {2} {3} {4} {5} {6}"
                            ' Code 20 writes 1 and code 21 writes 0.
                            cmd = String.Format(cmdDPN07343, CStr(st_date), lp_index.ToString(), MCID.ToString(), (4 + array_index).ToString(), lp_index.ToString(), cmd_line_no.ToString(), Abs(CMD_Type - 21))
							PrintLine(fn, cmd)
						Case 22, 23
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4)) - 1
							cmd_line_no = CInt(spa_address * 2 + slash)

                            Dim cmdDPN029 As String = "118 {0} {1} {2} {3} {4} {5} {6}"
                            ' Code 22 writes 1 and code 23 writes 0.
                            cmd = String.Format(cmdDPN029, CStr(st_date), lp_index.ToString(), MCID.ToString(), (5 + array_index).ToString(), lp_index.ToString(), cmd_line_no.ToString(), Abs(CMD_Type - 23))
							PrintLine(fn, cmd)
						Case 24
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4)) - 1
							cmd_line_no = CInt(spa_address * 2 + slash)

                            Dim cmdDPN033 As String = "118 {0} {1} {2} {3} {4} {5}"
                            cmd = String.Format(cmdDPN033, CStr(st_date), lp_index.ToString(), MCID.ToString(), (6 + array_index).ToString(), lp_index.ToString(), cmd_line_no.ToString())
							PrintLine(fn, cmd)
						Case 25
							' Code 25 reuses the layout of codes 16 and 17 with the value forced
							' to 3 and a trailing 1.
							CMD_Type = 3

                            Dim cmdDPN042 As String = "118 {0} {1} {2} {3} {4} {5} {6} 1"
                            cmd = String.Format(cmdDPN042, CStr(st_date), lp_index.ToString(), MCID.ToString(), (14 + array_index).ToString(), lp_index.ToString(), mac_addr, CMD_Type.ToString())
							PrintLine(fn, cmd)

						Case 26
							slash = 0
							' With slash forced to 0, the index is the first point of the spa, and
							' the last field is always "0".
							cmd_index = CInt(spa_address * 16 + slash)

                            Dim cmdDPN028 As String = "118 {0} {1} {2} {3} {4} {5} {6}"
                            cmd = String.Format(cmdDPN028, CStr(st_date), lp_index.ToString(), MCID.ToString(), (1 + array_index).ToString(), lp_index.ToString(), cmd_index.ToString(), "0")
							PrintLine(fn, cmd)

						Case 27
							CMD_Type = 12

                            Dim cmdDPN030 As String = "118 {0} {1} {2} 12 "
                            ' The message field is appended raw after fixed code 12, with no
                            ' quoting or padding.
                            cmd = String.Format(cmdDPN030, CStr(st_date), lp_index.ToString(), MCID.ToString()) & hrdrs_macro.Fields("message").Value
							PrintLine(fn, cmd)

						Case 28
                            ' The two properties are joined with one space and written as the last
                            ' field.
                            Dim msgSRB As String = hrdrs_macro.Fields("property1").Value & " " & hrdrs_macro.Fields("property2").Value
                            Dim cmdSRB As String = "118 {0} {1} {2} {3} {4} {5}"
                            cmd = String.Format(cmdSRB, CStr(st_date), lp_index.ToString(), MCID.ToString(), (8 + array_index).ToString(), lp_index.ToString(), msgSRB)
							PrintLine(fn, cmd)

						Case 29
                            Dim msgMSL As String = hrdrs_macro.Fields("property1").Value & " " & hrdrs_macro.Fields("property2").Value
                            Dim cmdMSL As String = "118 {0} {1} {2} {3} {4} {5} {6}"
                            cmd = String.Format(cmdMSL, CStr(st_date), lp_index.ToString(), MCID.ToString(), (16 + array_index).ToString(), lp_index.ToString(), mac_addr, msgMSL)
							PrintLine(fn, cmd)
						Case 30
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4)) - 1
							cmd_line_no = CInt(spa_address * 2 + slash)

                            ' Six properties are followed by the message, padded or cut to exactly
                            ' 16 characters and wrapped in double quotes; "HELLO" becomes "HELLO"
                            ' plus 11 spaces.
                            Dim msg2YSB As String = hrdrs_macro.Fields("property1").Value & " " & hrdrs_macro.Fields("property2").Value & " " & hrdrs_macro.Fields("property3").Value & " " & hrdrs_macro.Fields("property4").Value & " " & hrdrs_macro.Fields("property5").Value & " " & hrdrs_macro.Fields("property6").Value & " " & Chr(34) & Left(hrdrs_macro.Fields("message").Value & Space(16), 16) & Chr(34)
                            Dim cmd2YSB As String = "118 {0} {1} {2} {3} {4} {5} {6}"
                            cmd = String.Format(cmd2YSB, CStr(st_date), lp_index.ToString(), MCID.ToString(), 20 + array_index, lp_index.ToString(), cmd_line_no.ToString(), msg2YSB)
							PrintLine(fn, cmd)

						Case 32
                            Dim cmd00000 As String = "118 {0} {1} {2} 17 {3} {4} 3 "
                            ' property1 is appended after the fixed "3 ", and the raw address is
                            ' written as the point.
                            cmd = String.Format(cmd00000, CStr(st_date), lp_index.ToString(), MCID.ToString(), lp_index.ToString(), mac_addr) & hrdrs_macro.Fields("property1").Value
							PrintLine(fn, cmd)

						Case 34
                            Dim msg0030a As String = "118 {0} {1} {2} {3} 0"
                            ' Code 34 writes base code 127 plus the offset with a fixed 0
                            ' argument.
                            cmd = String.Format(msg0030a, CStr(st_date), lp_index.ToString(), MCID.ToString(), (127 + array_index).ToString())
							PrintLine(fn, cmd)

						Case 37
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4)) - 1
							cmd_line_no = CInt(spa_address * 2 + slash)
                            ' Codes 37 and 38 build the same line except for the field after the
                            ' reader index: 2 here and 1 for code 38.
                            Dim msg06a As String = String.Format("118 {0} {1} {2} 19 {3} {4} 2 1 {5} {6} {7} 1", CStr(st_date),
                                lp_index.ToString(), MCID.ToString(),
                                lp_index.ToString(), cmd_line_no.ToString(),
                                            Val("0" & hrdrs_macro.Fields("property1").Value).ToString(),
                                            Val("0" & hrdrs_macro.Fields("property2").Value).ToString(),
                                            Val("0" & hrdrs_macro.Fields("property3").Value).ToString())
                            cmd = String.Format("{0}", msg06a)
							PrintLine(fn, cmd)
						Case 38
							slash = Val(Mid(mac_addr, InStr(mac_addr, "R") + 1, 4)) - 1
							cmd_line_no = CInt(spa_address * 2 + slash)

                            Dim msg06b As String = String.Format("118 {0} {1} {2} 19 {3} {4} 1 1 {5} {6} {7} 1", CStr(st_date),
                                lp_index.ToString(), MCID.ToString(),
                                lp_index.ToString(), cmd_line_no.ToString(),
                                            Val("0" & hrdrs_macro.Fields("property1").Value).ToString(),
                                            Val("0" & hrdrs_macro.Fields("property2").Value).ToString(),
                                            Val("0" & hrdrs_macro.Fields("property3").Value).ToString())
                            cmd = String.Format("{0}", msg06b)
							PrintLine(fn, cmd)
					End Select
					gbl_errnum = 0
					hrdrs_macro.MoveNext()
					' Cancellation is checked after each row; the partial temp file is deleted and
					' Cancel_Download is set, so nothing reaches the driver folder.
					If Cancel_Flag Then
						FileClose(fn)
						Kill(tmpfn)
						Cancel_Download = True
						DLMeter_MSG = ""
						hrdrs_dev.Close()
						hrdrs_macro.Close()
						hide_ani()
						Exit Sub
					End If
				End While
			End If
			FileClose(fn)
			hwtest = 0.6666667
			DLMeter_Val(hwtest)
			' The name joins st_date, the computer name, lp_index padded to three digits ("002"
			' for 2) and "_U.cm3".
			FileCopy(tmpfn, tmpdir & "\Commands\" & st_date & ComputerName & Right("000" & lp_index, 3) & "_U.cm3")
			Kill(tmpfn)
			hwtest = 4095
			DLMeter_Val(hwtest)
		End If
		' Both the matched and the unmatched controller paths end here.
		DLMeter_MSG = ""
		hrdrs_dev.Close()
		' hrdrs_macro is still Nothing when the controller query found no row, so it is closed
		' only if it was created.
		If hrdrs_macro IsNot Nothing Then hrdrs_macro.Close()
		hide_ani()
		Exit Sub
L2:
		SHOW_ERR(Err.Number, Err.Description)
		' Error 91 (object variable not set) abandons the run and removes the temp file; any other
		' error is shown, and Resume Next continues with the statement after the one that failed.
		If Err.Number = 91 Then
			FileClose(fn)
			Kill(tmpfn)
			hide_ani()
		Else
			Resume Next
		End If

	End Sub



End Class ' LibFunctions
