' Reads this driver's pending rows from the controller_commands table through the shared ADODB
' connection DB_Hardware, splits each command text on spaces and acts on it. Text commands are
' matched on their first three letters and handle configuration download, shutdown, polling,
' cleanup, description refresh, debug mode and clearing. Any other command is matched on the
' numeric value of its first word; these build user or schedule objects, drive outputs, areas and
' points, or request data from the manager's Instance, addressed by the controller number held in
' rwr. Some branches delete every row up to the current id and leave at once; otherwise, after the
' loop, rows up to the last id read are deleted. Exec_dbCMDs reads the module fields Driver_ID,
' DB_Hardware, LocalPath, RemotePath and Controller, so other code has to set them first.
Imports ADODB
Imports OS

Module m_cnr
	''' <summary>
	''' Set by the cnd command from its second word; a missing or non-numeric word gives 0.
	''' </summary>
	Public Controller_Description As Integer
	''' <summary>
	''' Indexed by the controller number taken from a command, so that number has to lie within the
	''' array's bounds.
	''' </summary>
	Public Controller() As Controller_Type
	''' <summary>
	''' Set by dbg from the last character of the command; "dbg" alone ends in the padding space and
	''' gives 0.
	''' </summary>
	Public Debug_Mode As Short
	Public DB_Hardware As ADODB.Connection
	''' <summary>
	''' Addresses have the form "Driver_ID.n", so this value is the prefix that selects this
	''' driver's rows and controllers.
	''' </summary>
	Public Driver_ID As Integer
	Public errName As String
	''' <summary>
	''' Base folder for the Commands and CBuffer subfolders whose files are deleted here.
	''' </summary>
	Public LocalPath As String
	''' <summary>
	''' Reset to 0 at the start and again after each row.
	''' </summary>
	Public gbl_errnum As Integer
	''' <summary>
	''' Folder that holds download.exe, which dnl launches.
	''' </summary>
	Public RemotePath As String

	''' <summary>
	''' Handles this driver's rows from controller_commands by the first three characters of the
	''' first word, else by the word's number, then deletes every handled row by id.
	''' </summary>
	Public Sub Exec_dbCMDs()
		'==========================================================================
		'Executes commands placed into the download table
		'==========================================================================
        On Error GoTo err_exec_DBcmds
		Dim rs As ADODB.Recordset
		Dim info() As String
        Dim timestr As String
		Dim ui_code As Integer
		Dim cmd_id As Double
		Dim h As Short
		Dim strCMD As String
		Dim i As UInteger
        Dim rwr As UInteger
        Dim bin As String
        Dim ukey As UShort
		rwr = 0
		gbl_errnum = 0
		strCMD = ""
		rs = New ADODB.Recordset
		rs.ActiveConnection = DB_Hardware
		' Opened client-side on DB_Hardware with optimistic locking.
		rs.CursorType = CursorTypeEnum.adOpenForwardOnly
		rs.LockType = LockTypeEnum.adLockOptimistic
		rs.CursorLocation = CursorLocationEnum.adUseClient
		' The pattern '7.%' for Driver_ID 7 matches addresses such as 7.1 and 7.12 but not 17.1.
		rs.Open(TSQL("select * from controller_commands where address like '" & Driver_ID & ".%'"))
		' If the open failed, the error handler resumes here and the sub exits without deleting
		' any row.
		If (rs.State And ObjectStateEnum.adStateOpen) = 0 Then Exit Sub
		While Not rs.EOF
			' Prefixing "" turns a Null field into empty text before Trim.
			strCMD = Trim("" & rs.Fields("cmd").Value)
			If strCMD <> "" Then
				' A lone word gets a trailing space so that Split yields at least two parts: "dnl"
				' becomes "dnl " and info is {"dnl", ""}, so info(1) exists.
				If InStr(strCMD, " ") = 0 Then
					strCMD = strCMD & " "
				End If
			End If
			' Remembered across rows; every delete removes this id and all lower ids for the
			' driver.
			cmd_id = rs.Fields("id").Value
			Add_List("Received Command " & strCMD)
			' An empty command has no space, so it skips dispatch and moves on to the next row.
			If InStr(strCMD, " ") <> 0 Then
				info = Split(strCMD, " ")
				' The "0" prefix makes a missing or non-numeric second word give 0; "302 5" gives
				' rwr 5.
				rwr = Val("0" & info(1))
				' Lowercasing lets "POLL" and "poll" both reach the pol case.
				Select Case LCase(Left(info(0), 3))
					Case "dnl"
						'===========================================================================================
						'Download new configuration
						'===========================================================================================
						Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
					Case "fin"
						'=============================================
						'Shutdown requested by the Powerhouse Core. 
						'=============================================
						DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & cmd_id + 1 & " and address like '" & Driver_ID & ".%'"))
						rs.Close()
						Add_List("Driver has received a command to shutdown from the remote host.")
						Shutdown()
						Exit Sub
					Case "cnr"
						Refresh_Controller_Name((Val("0" & info(1))))
					Case "cnd"
						Controller_Description = Val("0" & info(1))
					Case "pol"
						'=========================================================================
						'Poll the controller to determine if it is online or offline
						'=========================================================================
						strCMD = Trim(Mid(strCMD, InStr(strCMD, "POLL") + 5, 10))
						If strCMD <> "" Then
							rwr = Val(info(1))
							' Status text is "0;n;IP;IP;Model", stored under the controller number
							' as its key.
							timestr = "0;" & rwr & ";" & Controller(rwr).IP & ";" & Controller(rwr).IP & ";" & Controller(rwr).Model
							Write_Info("Status_Drivers", "" & rwr, timestr, "\Status\Driver")
							'===========================================================================================
							'io update, reset the current connection status
							'===========================================================================================
							DB_Hardware.Execute(TSQL("update [controllers] set cstatus= 0 where address = '" & Driver_ID & "." & rwr & "'"))
						End If
						'===========================================================================================
						'delete the poll cmd since we are using the poll cmd as a stop cmd
						'===========================================================================================
						DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & cmd_id + 1 & " and address like '" & Driver_ID & ".%'"))
						' The recordset is closed here because this branch always exits below.
						rs.Close()
						' The last character picks the action: "3 1" re-initializes controller 3,
						' while any other ending removes it and sets it offline.
						Select Case Right(strCMD, 1)
							Case "1"
								'Initialize the controller after powering off
								Controller(rwr).Info = ""
								i_Init(Driver_ID & "." & rwr)
							Case Else
                                DalteDor.BoschManager.Instance.RemoveController(rwr)
                                Go_Offline(rwr)
						End Select
						' Only pol and clr clear Exec_Flag on exit; ini and rgn leave it as it is.
						Exec_Flag = False
						Exit Sub
					Case "ini"
						'===========================================================================================
						'Initialization Command cleanup
						'===========================================================================================
						DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & cmd_id + 1 & " and address like '" & Driver_ID & ".%'"))
						rs.Close()
						Exit Sub
					Case "rgn"
						'===========================================================================================
						'Since we are going to reset this here don't lose them down stream this will change the state of the controller back to refresh
						'================================================================================================================================
						DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & cmd_id + 1 & " and address like '" & Driver_ID & ".%'"))
						rs.Close()
						Refresh_RegDesc()
						Exit Sub
					' ram and sa_ take no action and fall through to the log line below.
					Case "ram"
					Case "sa_"
					Case "dbg"
						Debug_Mode = Val("0" & Right(strCMD, 1))
					Case "clr"
						'========================
						'Clear request submitted
						'========================
						FileClose(h)
						' Deletes every file in the Commands folder; if Kill raises an error, the
						' handler reports it and continues.
						Kill(LocalPath & "\Commands\*.*")
						I_logevent("0", "" & Driver_ID, "SE041", "", 0, "")
						DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & cmd_id + 1 & " and address like '" & Driver_ID & ".%'"))
						rs.Close()
						Exec_Flag = False
						Exit Sub
                    Case Else
                        ' The first word's numeric value chooses the case; an unknown word gives
                        ' 0, which matches no case.
                        Select Case Val(info(0))
                    Case 108
                        ' Code 108 takes its controller from the third word and a code from the
                        ' fourth.
                        rwr = Val("0" & info(2))
                        ui_code = Val("0" & info(3))
                    Case 115, 9115
                        'USER INFORMATION REQUEST
                        rwr = Val("0" & info(2))
                    ' These codes are accepted without any action.
                    Case 999, 9099, 9100
                    Case 9103
                        'Reboot
                        rwr = Val("0" & info(2))
                        i_Init(Driver_ID & "." & rwr)
                    Case 15
                        rwr = Val("0" & info(1))
                    Case 206
                        'Event Request
                    Case 301
                        'DELETE LOG BUFFER
                        Kill(LocalPath & "\CBuffer\*." & Right("000" & rwr, 3))

                        Controller(rwr).StatusTimer = 0
                    Case 2305
                        'COMARD-USER DELETE
                        DalteDor.BoschManager.Instance.RemoveUser(rwr, Val("0" & info(2)))
                    Case 302
                        'Sync Controller Date&Time
                        rwr = Val("0" & info(1))
                        DalteDor.BoschManager.Instance.SetDateTime(rwr)
                    Case 305
                        'USER INFORMATION DATA
                        Dim usr As New DalteDor.BoschUser
                        usr.UserID = CUShort(Val("0" & info(3)))
                        ' "12345:67" gives card 12345 from the text before the colon and facility
                        ' 67 from the text after it.
                        usr.CardNumber = CUInt(Val("0" & Left(info(2), InStr(info(2), ":") - 1)))
                        usr.FacilityCode = CUShort(Val("0" & Mid(info(2), InStr(info(2), ":") + 1)))
                        usr.GroupID = CUShort(Val("0" & info(5)))
                        i = InStr(strCMD, "^")
                        If i <> 0 Then
                            ' For "...^ABC^" the text after the first "^" is "ABC^", and dropping
                            ' its last character leaves "ABC".
                            usr.Username = Mid(strCMD, CInt(i + 1))
                            usr.Username = Left(usr.Username, Len(usr.Username) - 1)
                        Else
                            usr.Username = ""
                        End If
                        usr.Passcode = info(4)
                        'DOOR AUTHORITY LEVEL 
                        For i = 1 To 8
                            usr.AuthorityLevels.Add(CByte(i), CByte(Hex2Dec(Mid(info(6), CInt(i), 1))))
                        Next
                        For i = 9 To 16
                            usr.AuthorityLevels.Add(CByte(i), CByte(Hex2Dec(Mid(info(7), CInt(i - 8), 1))))
                        Next
                        For i = 17 To 24
                            usr.AuthorityLevels.Add(CByte(i), CByte(Hex2Dec(Mid(info(8), CInt(i - 16), 1))))
                        Next
                        For i = 25 To 32
                            usr.AuthorityLevels.Add(CByte(i), CByte(Hex2Dec(Mid(info(9), CInt(i - 24), 1))))
                        Next
                        DalteDor.BoschManager.Instance.DownloadUser(rwr, usr)
                    Case 306
                        'SKED INFORMATION UPDATE
                        Dim shed As New DalteDor.BoschSked
                        shed.Enabled = True
                        ' Expected words: controller, sked id, holiday flag, day value, holiday
                        ' value, MMDD, hour, minute, editable flag.
                        shed.SkedID = CUShort(Val("0" & info(2)))
                        ' Only the exact text "false" clears the flag; any other text sets it.
                        If info(3) = "false" Then
                            shed.ExceptHolidays = False
                        Else
                            shed.ExceptHolidays = True
                        End If
                        ' Padded to seven characters, then read Sunday to Saturday; if mDec2Bin
                        ' returns "101", bin is "0000101" and only Thursday and Saturday are set.
                        bin = Right("0000000" & mDec2Bin(info(4)), 7)
                        If Mid(bin, 1, 1) = "1" Then shed.Sunday = True Else shed.Sunday = False
                        If Mid(bin, 2, 1) = "1" Then shed.Monday = True Else shed.Monday = False
                        If Mid(bin, 3, 1) = "1" Then shed.Tuesday = True Else shed.Tuesday = False
                        If Mid(bin, 4, 1) = "1" Then shed.Wedensday = True Else shed.Wedensday = False
                        If Mid(bin, 5, 1) = "1" Then shed.Thursday = True Else shed.Thursday = False
                        If Mid(bin, 6, 1) = "1" Then shed.Friday = True Else shed.Friday = False
                        If Mid(bin, 7, 1) = "1" Then shed.Saturday = True Else shed.Saturday = False
                        ' The same padding to four characters gives Holiday1 to Holiday4 in order.
                        bin = Right("0000" & mDec2Bin(info(5)), 4)
                        If Mid(bin, 1, 1) = "1" Then shed.Holiday1 = True Else shed.Holiday1 = False
                        If Mid(bin, 2, 1) = "1" Then shed.Holiday2 = True Else shed.Holiday2 = False
                        If Mid(bin, 3, 1) = "1" Then shed.Holiday3 = True Else shed.Holiday3 = False
                        If Mid(bin, 4, 1) = "1" Then shed.Holiday4 = True Else shed.Holiday4 = False
                        ' "0314" gives month 3 from the first two characters and day 14 from the
                        ' last two.
                        shed.DayOfMonth = CByte(Val("0" & Right(info(6), 2)))
                        shed.Month = CByte(Val("0" & Left(info(6), 2)))
                        ' Hour and minute are converted without the "0" prefix, so text that is
                        ' not numeric raises an error, which goes to the handler.
                        shed.Hour = CByte(info(7))
                        shed.Minute = CByte(info(8))
                        If Val("0" & info(9)) = 0 Then
                            shed.Editable = False
                        Else
                            shed.Editable = True
                        End If
                        DalteDor.BoschManager.Instance.SetSketInfo(rwr, shed)
                    Case 322, 323
                        'Output Commands
                        ukey = CUShort(Val("0" & info(3)))
                        ' Only for 322 are outputs 0, 1 and 2 remapped to 254, 253 and 255; other
                        ' numbers, and every number for 323, pass through unchanged.
                        If Val("0" & info(0)) = 322 Then
                            If ukey = 0 Then
                                ukey = 254
                            ElseIf ukey = 1 Then
                                ukey = 253
                            ElseIf ukey = 2 Then
                                ukey = 255
                            End If
                        End If
                        If info(2) = "on" Then
                            DalteDor.BoschManager.Instance.SetOutput(rwr, ukey, True)
                        Else
                            DalteDor.BoschManager.Instance.SetOutput(rwr, ukey, False)
                        End If
                    Case 324
                        'Arm an Area Command
                        Select Case info(2)

                            Case "ExitArea"
                                ' + binds tighter than &, so "2" + 1 becomes 3 before the prefix
                                ' is added, and area word "2" addresses area 3. An area mode not
                                ' named here does nothing.
                                DalteDor.BoschManager.Instance.ArmArea(rwr, CUShort(Val("0" & info(3) + 1)), DalteDor.Enums.BoschAreaMode.ExitArea)
                            Case "PerimeterDelayExit"
                                DalteDor.BoschManager.Instance.ArmArea(rwr, CUShort(Val("0" & info(3) + 1)), DalteDor.Enums.BoschAreaMode.PerimeterDelayExit)
                            Case "PerimeterInstantAlarm"
                                DalteDor.BoschManager.Instance.ArmArea(rwr, CUShort(Val("0" & info(3) + 1)), DalteDor.Enums.BoschAreaMode.PerimeterInstantAlarm)

                        End Select

                    Case 325
                        'Disarm an area command
                        DalteDor.BoschManager.Instance.ArmArea(rwr, CUShort(Val("0" & info(2) + 1)), DalteDor.Enums.BoschAreaMode.Disarm)
                    Case 326
                        'SilencePanicsandAlarms
                        DalteDor.BoschManager.Instance.SilenceArea(rwr, CUShort(Val("0" & info(2)) + 1))

                    Case 330
                        ' The third word picks bypass or unbypass for the point number in the
                        ' fourth word; any other word does nothing.
                        Select Case info(2)

                            Case "unbypass"
                                DalteDor.BoschManager.Instance.UnbypassPoint(rwr, CUShort(info(3)))
                            Case "bypass"
                                DalteDor.BoschManager.Instance.BypassPoint(rwr, CUShort(info(3)))
                        End Select

                    Case 402
                        'CRC Point words UNSUPPORTED
                        DalteDor.BoschManager.Instance.SetAreaText(rwr, 0, "")
                        DalteDor.BoschManager.Instance.SetOutputText(rwr, 0, "")
                        DalteDor.BoschManager.Instance.SetPointText(rwr, 0, "")
                    Case 404
                        'CC-Download and activate user
                        Controller(rwr).ImportCN = False
                        Controller(rwr).ImportPIN = False
                        DalteDor.BoschManager.Instance.GetUserInfo(rwr)
                    Case 407
                        'Request Sked data from the controller
                        DalteDor.BoschManager.Instance.GetSkedInfo(rwr)
                    Case 408
                        'Request Point & Output Text from the controller
                        DalteDor.BoschManager.Instance.GetPointText(rwr)
                        DalteDor.BoschManager.Instance.GetOutputText(rwr)
                    Case 409
                        'Request Area Text from the controller
                        DalteDor.BoschManager.Instance.GetAreaText(rwr)
                        'Request Door Text from controller
                        DalteDor.BoschManager.Instance.GetDoorText(rwr)
                        End Select
                End Select
                ' Logs the command a second time for every branch that did not exit early.
                Add_List(strCMD)
			End If
			gbl_errnum = 0
			rs.MoveNext()
		End While
		rs.Close()
		' cmd_id is still 0 only when no row was read. Rows added after the query have higher ids
		' and wait for the next call.
		If cmd_id > 0 Then
			DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & cmd_id + 1 & " and address like '" & Driver_ID & ".%'"))
		End If
		Exit Sub
        err_exec_DBcmds:
		errName = "err_exec_DBcmds"
		show_err(errName & ":  " & Err.Description)
		' Any runtime error is reported and execution resumes at the next statement, so one bad
		' row is logged and the loop carries on.
		Resume Next
	End Sub

End Module
