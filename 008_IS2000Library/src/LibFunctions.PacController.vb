' Builds a command file for one PAC controller and copies it into that controller's driver
' Commands folder. PAC_Controller looks the controller up by address, then writes text records
' (319, 320) chosen by the command code m, the controller type and the connection type. It writes
' them to a local temp file, copies that out under a lastmod-prefixed .CM1 name and deletes the
' temp file. A PollNow may also produce a separate 208 file the same way.
Option Strict Off
Option Explicit On

Partial Public Class LibFunctions
	'' PAC controller programming
	'' INPUT:
	''   adr         Address of Controller
	''   m           Integer command to process
	Public Sub PAC_Controller(ByVal adr As String, ByVal m As Short, ByVal f As Boolean) 'poll too
		' Each failing statement is reported through SHOW_ERR; error 91 ends the sub, and any
		' other error resumes at the next statement.
		On Error GoTo PROC_ERR
		Dim t_Cnr As ADODB.Recordset
		Dim v_cdata, v_ports As String
		Dim i, p1, p2, p3, v_Driver, v_Mod, v_NEWPut, v_Site, v_Oem, v_ON As Short

		Dim v_LastP As String
		Dim v_CnrFile, v_CmdFile As Short
		Dim v_Int As Short
		Dim v_NEW As String
		Dim v_Save1, v_Save2, v_Temp1, v_Temp2, v_Temp3, v_Temp4, v_Temp5, v_Temp6 As String
		Dim pactzcount As Integer
		Dim v_primary_dial As ADODB.Recordset
		Dim phone_found As Boolean

		pactzcount = 0

		phone_found = False

		' adr is expected as "driver.module", e.g. "12.3" gives driver 12 and module 3. Only up to
		' three characters after the dot are read, and the "0" prefix turns an empty part into 0.
		p1 = InStr(adr, ".")
		v_Driver = Val("0" & Left(adr, p1 - 1))
		v_Mod = Val("0" & Mid(adr, p1 + 1, 3))
		If Me.Do_Not_Show = 0 Then show_ani("filecopy")
		DLMeter_Val(0.0#)
		DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31909)
		t_Cnr = New ADODB.Recordset
		t_Cnr.ActiveConnection = DB_Hardware
		t_Cnr.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
		t_Cnr.LockType = ADODB.LockTypeEnum.adLockOptimistic
		t_Cnr.CursorLocation = ADODB.CursorLocationEnum.adUseClient
		' Apostrophes in the address are doubled so it stays one SQL string literal.
		t_Cnr.Open(TSQL("select * from controllers where address = '" & Replace(adr & "", "'", "''") & "'"))
		DLMeter_Val(0.5)
		' Nothing is written unless a matching row exists and its poll flag is 1; otherwise the
		' recordset is just closed.
		If Not t_Cnr.EOF Then
			If t_Cnr.Fields("poll").Value = 1 Then ' poll for data from controller; prime for status
				v_CnrFile = FreeFile()
				' The temp file name is rebuilt verbatim at the copy and at the Kill, so all three
				' expressions must change together.
				FileOpen(v_CnrFile, LocalPath & "\" & ComputerName & "paccnr" & m & RandNum & ".tmp", OpenMode.Output, OpenAccess.Default, OpenShare.Default)
				v_NEW = RemotePath & "\Drivers\" & v_Driver
				' v_ON holds the physical address, v_Oem the controller address, v_Site the
				' controller type, v_Int the connection type, p2 the site and v_NEWPut the
				' channel.
				v_ON = Val(t_Cnr.Fields("physical_address").Value) & ""
				v_Oem = Val(t_Cnr.Fields("controller_address").Value)
				v_Site = Val("0" & t_Cnr.Fields("controller_type").Value)
				v_Int = Val("0" & t_Cnr.Fields("connection_type").Value)
				p2 = Val("0" & t_Cnr.Fields("site").Value)
				v_NEWPut = Val("0" & t_Cnr.Fields("channel").Value)
				' Only connection types 5 to 8 open v_primary_dial, and phone_found records this
				' so the recordset is closed at the end. Later code that reads v_primary_dial
				' relies on the same range.
				Select Case v_Int
					Case 1 To 4
					Case 5 To 8
						phone_found = True
						v_primary_dial = New ADODB.Recordset
						v_primary_dial.ActiveConnection = DB_Hardware
						v_primary_dial.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
						v_primary_dial.LockType = ADODB.LockTypeEnum.adLockOptimistic
						v_primary_dial.CursorLocation = ADODB.CursorLocationEnum.adUseClient
						v_primary_dial.Open(TSQL("select top 1 * from channels where driver_id = " & v_Driver & " and site = " & p2 & " and channel = " & v_NEWPut))

						' Dial times are stored as HHMM, left-padded to four digits and sent as
						' minutes in hex: "0130" gives 90, "5A"; "730" becomes "0730", 450, "1C2".
						v_Save1 = Right("0000" & v_primary_dial.Fields("dial_time1").Value, 4)
						v_Save2 = Right("0000" & v_primary_dial.Fields("dial_time2").Value, 4)
						v_Save1 = Hex(Val(Left(v_Save1, 2)) * 60 + Val(Right(v_Save1, 2)))
						v_Save2 = Hex(Val(Left(v_Save2, 2)) * 60 + Val(Right(v_Save2, 2)))

						If Val("0" & v_primary_dial.Fields("port_type").Value) = 3.0# Then
							If t_Cnr.Fields("poll").Value = "1" Then Exit Select
							' Open Modem Selected             Com2                   Port type
							PrintLine(v_CnrFile, "319 " & v_Oem & " R " & Hex(p2) & " " & Val("0" & v_primary_dial.Fields("port2").Value) & " " & Val("0" & v_primary_dial.Fields("port_type").Value) & " " & Hex(Val("0" & v_primary_dial.Fields("baud_rate2").Value)) & " " & Left(v_primary_dial.Fields("phone_number").Value & Space(14), 14) & " " & v_Save1 & " " & v_Save2 & " " & Hex(Val("0" & v_primary_dial.Fields("on_time").Value)))
						Else
							' Open Modem Selected             Com2                   Port type
							PrintLine(v_CnrFile, "319 " & v_Oem & " R " & Hex(p2) & " " & Val("0" & v_primary_dial.Fields("port2").Value) & " " & Val("0" & v_primary_dial.Fields("port_type").Value) & " " & Hex(Val("0" & v_primary_dial.Fields("baud_rate2").Value)) & " " & Left(v_primary_dial.Fields("phone_number").Value & Space(14), 14) & " " & v_Save1 & " " & v_Save2 & " " & Hex(Val("0" & v_primary_dial.Fields("on_time").Value)))
						End If
				End Select

				Select Case m
					Case 0 ' Status
					Case 1 ' PollNow
						v_Temp1 = "" & t_Cnr.Fields("card_format4").Value

						' A card_format4 shorter than 13 characters is replaced by eight zero
						' tokens. The search for the second space then needs at least two spaces
						' in the string.
						If Len(v_Temp1) < 13 Then v_Temp1 = "0 0 0 0 0 0 0 0"
						p1 = InStr(v_Temp1, " ")
						p3 = InStr(p1 + 1, v_Temp1, " ")
						' Keeps the first two space-separated tokens, e.g. "5 12 0 1" gives "5
						' 12".
						v_Temp2 = Left(v_Temp1, p3 - 1)
						v_Temp3 = "" & t_Cnr.Fields("card_format5").Value

						' The fallback is two 20-space fields followed by 80.
						If Len(v_Temp3) < 40 Then v_Temp3 = Space(20) & " " & Space(20) & " 80"
						' Types 14000 to 14199 get a C16 record with the first two tokens and the
						' numeric value of the last token. Types 14200 to 14999 get a C1C record
						' with the whole card_format4. Other types get no record here.
						Select Case v_Site
							Case 14000 To 14199 ' Honeywell
								PrintLine(v_CnrFile, "319 " & v_Oem & " C16 " & Hex(p2) & " " & Hex(v_ON) & " 1 " & v_Temp2 & " 0 " & Space(14) & " " & Val("0" & Mid(v_Temp1, InStrRev(v_Temp1, " ") + 1)) & " " & v_Temp3)
							Case 14200 To 14999 ' Samsung XP32/XP64
								v_Temp2 = v_Temp3
								PrintLine(v_CnrFile, "319 " & v_Oem & " C1C " & Hex(p2) & " " & Hex(v_ON) & " 1 " & v_Temp1 & " " & v_Temp3)
						End Select

						' Connection types 3 and 6 add a 320 C17 record, with card_format6
						' right-aligned to 20 characters. Types 5, 7 and 8 repeat the modem 319 R
						' record from the same channel row, and 1, 2 and 4 add nothing.
						Select Case v_Int
							Case 1 To 4
								If v_Int = 3 Then
									PrintLine(v_CnrFile, "320 " & v_Oem & " C17 " & Hex(p2) & " " & Hex(v_ON) & " 1 " & Right(Space(20) & t_Cnr.Fields("card_format6").Value, 20) & " " & Space(20) & " " & Space(20))
								End If
							Case 5 To 8 'execute command request on primary port to 320 format
								If v_Int = 6 Then
									PrintLine(v_CnrFile, "320 " & v_Oem & " C17 " & Hex(p2) & " " & Hex(v_ON) & " 1 " & Right(Space(20) & t_Cnr.Fields("card_format6").Value, 20) & " " & Space(20) & " " & Space(20))
								Else
									v_Save1 = Right("0000" & v_primary_dial.Fields("dial_time1").Value, 4)
									v_Save2 = Right("0000" & v_primary_dial.Fields("dial_time2").Value, 4)
									v_Save1 = Hex(Val(Left(v_Save1, 2)) * 60 + Val(Right(v_Save1, 2)))
									v_Save2 = Hex(Val(Left(v_Save2, 2)) * 60 + Val(Right(v_Save2, 2)))
									' Open Modem Selected             Com2                   Port type
									PrintLine(v_CnrFile, "319 " & v_Oem & " R " & Hex(p2) & " " & Val("0" & v_primary_dial.Fields("port2").Value) & " " & Val("0" & v_primary_dial.Fields("port_type").Value) & " " & Hex(Val("0" & v_primary_dial.Fields("baud_rate2").Value)) & " " & Left(v_primary_dial.Fields("phone_number").Value & Space(14), 14) & " " & v_Save1 & " " & v_Save2 & " " & Hex(Val("0" & v_primary_dial.Fields("on_time").Value)))
								End If
						End Select
						' The 208 file name ends with the last three digits of the controller
						' address, so address 7 gives "_007".
						If v_Int <> 6 Then
							v_CmdFile = FreeFile()
							FileOpen(v_CmdFile, LocalPath & "\" & ComputerName & "208" & v_NEWPut & RandNum & ".tmp", OpenMode.Output, OpenAccess.Default, OpenShare.Default)
							v_NEW = RemotePath & "\Drivers\" & v_Driver
							PrintLine(v_CmdFile, "208 " & v_Oem & " " & v_NEWPut & " ")
							FileClose(v_CmdFile)
							FileCopy(LocalPath & "\" & ComputerName & "208" & v_NEWPut & RandNum & ".tmp", v_NEW & "\Commands\" & lastmod() & ComputerName & "208" & v_NEWPut & "_" & Right("000" & v_Oem, 3) & ".CM1")
							Kill(LocalPath & "\" & ComputerName & "208" & v_NEWPut & RandNum & ".tmp")
						End If
					Case 2 ' Sync Time
						Select Case v_Site
							Case 14000 To 14199, 14200 To 14999 ' Honeywell, Samsung XP32/XP64
								' Records are written only when the physical address is 1 or f is
								' set. Connection types 1 and 7 leave the inner Select without
								' writing.
								If v_ON = 1 Or f Then
									If v_Int = 1 Then
										Exit Select
									ElseIf v_Int = 7 Then
										Exit Select
									End If
									' One C1A record is written for each of area1 through area7,
									' with the area value in hex.
									For i = 1 To 7
										PrintLine(v_CnrFile, "319 " & v_Oem & " C1A " & Hex(p2) & " 0 " & i & " " & Hex(Val("0" & t_Cnr.Fields("area" & i).Value)))
									Next i
								End If

						End Select
					Case 3 ' Tamper Panel
						If "" & t_Cnr.Fields("model").Value = "Enhanced" Then
							Dim t_Cnr2 As New ADODB.Recordset
							t_Cnr2.ActiveConnection = DB_Hardware
							t_Cnr2.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
							t_Cnr2.LockType = ADODB.LockTypeEnum.adLockOptimistic
							t_Cnr2.CursorLocation = ADODB.CursorLocationEnum.adUseClient
							' Enhanced panel settings come from the sub-controller whose address
							' is this controller's address plus ".5".
							t_Cnr2.Open(TSQL("select top 1 * from sub_controllers where address = '" & Replace(t_Cnr.Fields("address").Value & "", "'", "''") & ".5" & "'"))

							v_cdata = "" & t_Cnr2.Fields("comms_setup").Value
							' C20 uses field 1 as stored, field 2 converted from decimal to binary
							' to hex, field 3 zero-padded to 8 digits and field 4 right-aligned to
							' 8 characters.
							PrintLine(v_CnrFile, "319 " & v_Oem & " C20 " & Hex(p2) & " " & Hex(v_ON) & " 1 " & pField(1, v_cdata) & " " & Bin2Hex(Dec2Bin(pField(2, v_cdata))) & " " & Right("00000000" & pField(3, v_cdata), 8) & " " & Right("        " & pField(4, v_cdata), 8))
							v_cdata = "" & t_Cnr2.Fields("alarm_panel_config").Value
							' 32 C22 records, one per alarm_panel_config field, each with its
							' index in hex, characters 3 and 4, and character 5.
							For i = 1 To 32
								PrintLine(v_CnrFile, "319 " & v_Oem & " C22 " & Hex(p2) & " " & Hex(v_ON) & " " & Hex(i) & " " & Mid(pField(i, v_cdata), 3, 2) & " " & Mid(pField(i, v_cdata), 5, 1))
							Next i
							t_Cnr2.Close()
						End If

				End Select

				' The file is closed before the copy so every printed line is in it.
				FileClose(v_CnrFile)
				DLMeter_Val(1.0#)
				' The destination name combines the driver folder from v_NEW, the command code m
				' and the address padded to three digits.
				FileCopy(LocalPath & "\" & ComputerName & "paccnr" & m & RandNum & ".tmp", v_NEW & "\Commands\" & lastmod() & ComputerName & "paccnr" & m & "_" & Right("000" & v_Oem, 3) & ".CM1")
				Kill(LocalPath & "\" & ComputerName & "paccnr" & m & RandNum & ".tmp")
			End If
		End If
		t_Cnr.Close()

		' v_primary_dial exists only when the connection type was 5 to 8.
		If phone_found Then v_primary_dial.Close()
		Exit Sub
PROC_ERR:
		SHOW_ERR(Err.Number, Err.Description)
		If Err.Number = 91 Then Exit Sub
		Resume Next
	End Sub

End Class
