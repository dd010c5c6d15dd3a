' Sets up this driver's controllers, writes their status files and the driver's status file, sends
' camera commands and shuts the service down. i_Init takes "I" for every address or a dotted
' address for one controller. It reads settings from the controllers table, or from per-controller
' config sections in standalone mode. For each controller with polling on, it fills the shared
' Controller and PollDriver entries, indexed 0 to 254, and registers a port with InovonicsManager.
' Scrn_Controller and Scrn_Driver publish that state through Write_Info. Shutdown undoes the setup
' and ends the process.
Option Strict Off
Option Explicit On

Imports InovonicsInterface

Partial Module DriverModule
	
	
	
	Public Sub i_Init(ByVal adr As String)
		' Any error is logged and execution resumes at the next line, except error 91, which
		' leaves the sub.
		On Error GoTo err_I_Init
		
		Dim rsInitDrivers As ADODB.Recordset
		Dim addr As UInteger
		Dim startAddr As Short
		Dim endAddr As Short
		Dim polly As Short
		Dim threadID As String = ""
		Dim PollDelay As String = ""
		Dim Retry_count As String = ""
		Dim eth_tcpport As Short
		Dim gwAddr As String = ""
		Dim BR As String = ""
		Dim Connect_Type As String = ""
		Dim uspassword As String = ""
		Dim Model As String = ""
		Dim Add_MCS As Boolean
		Dim pcstr As Double
		
		Add_List("I_Init Function Started")
		Add_MCS = False
		pcstr = NextUtag()
		pcstr = 0
		
		' Prefixing "0" makes a missing or empty setting evaluate to 0, which is then replaced by
		' the default; an absent Badge_Length gives "0", so the value becomes 6.
		Badge_Length = Val("0" & Read_Config("General", "Badge_Length"))
		If Badge_Length = 0 Then Badge_Length = 6
		Reissue_Length = Val("0" & Read_Config("General", "Reissue_Length"))
		If Reissue_Length = 0 Then Reissue_Length = 1
		Add_List("Badge Length: " & Badge_Length)
		Add_List("Re-issue Length:  " & Reissue_Length)
		
		' The argument "I" clears every poll slot; otherwise only the slot after the first dot is
		' cleared, so "3.17" gives InStr 2, Mid from position 3 yields "17", and slot 17 is reset.
		If adr = "I" Then
			For addr = 0 To 254
				PollDriver(addr) = 0
			Next 
		Else
			addr = InStr(adr, ".")
			addr = Val("0" & Mid(adr, addr + 1))
			PollDriver(addr) = 0
		End If
		Add_MCS = True
		
		If StandAlone_Mode = 0 Then
			rsInitDrivers = New ADODB.Recordset
			rsInitDrivers.ActiveConnection = DB_Hardware
			rsInitDrivers.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
			rsInitDrivers.LockType = ADODB.LockTypeEnum.adLockOptimistic
			rsInitDrivers.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			
			If adr = "I" Then
				rsInitDrivers.Open(IS2_Lib.tsql("select * from controllers where driver_id = " & Driver_ID & " order by controller_address"))
			Else
				
				' Single quotes in the address are doubled so the value stays inside the SQL
				' string literal.
				rsInitDrivers.Open(IS2_Lib.tsql("select * from controllers where driver_id = " & Driver_ID & " and address = '" & Replace(adr, "'", "''") & "'"))
				
			End If
		Else
			' In standalone mode the addresses come from a range: 0 to 254 for "I", or one address
			' when startAddr equals endAddr.
			If adr = "I" Then
				startAddr = 0
				endAddr = 254
				addr = 0
			Else
				startAddr = InStr(adr, ".")
				startAddr = Mid(adr, startAddr + 1)
				endAddr = startAddr
				addr = startAddr
			End If
		End If
		gbl_errnum = 0
		' Each pass handles one controller; the database path ends at EOF, and the standalone path
		' ends once addr passes endAddr or 254.
		Do
			
			If StandAlone_Mode = 0 Then
				If rsInitDrivers.EOF Then Exit Do
				' If db_err_proc reports a database error, the recordset is closed and
				' initialisation stops.
				If db_err_proc() Then
					rsInitDrivers.Close()
					Exit Sub
				End If
				polly = Val("0" & rsInitDrivers.Fields("poll").Value)
				addr = Val(rsInitDrivers.Fields("controller_address").Value)
				
			Else
				If addr > endAddr Then Exit Do
				polly = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Poll"))
			End If
			' Only controllers whose Poll setting is exactly 1 are configured and registered; all
			' others keep PollDriver at 0.
			If polly = 1 Then
				Add_List("Turn POLLING ON for " & addr)
				If StandAlone_Mode = 0 Then
					Max_Events = Val("0" & rsInitDrivers.Fields("max_events").Value)
					If Max_Events = 0 Then Max_Events = 5000
					eth_tcpport = Val(rsInitDrivers.Fields("physical_address").Value) & ""
					
					PollDriver(addr) = 1
					Connect_Type = Val("0" & rsInitDrivers.Fields("Connection_Type").Value)
					uspassword = "" & rsInitDrivers.Fields("password").Value
					' A blank or whitespace-only password falls back to "password".
					If LTrim(RTrim(uspassword)) = "" Then uspassword = "password"
					BR = Val("0" & rsInitDrivers.Fields("baud_rate").Value)
					PollDelay = Val("0" & rsInitDrivers.Fields("Poll_Delay").Value)
					PollDelay = "5000"
					Retry_count = Val("0" & rsInitDrivers.Fields("retry_count").Value)
					gwAddr = "" & rsInitDrivers.Fields("EC_1_Name").Value
					threadID = Val("0" & rsInitDrivers.Fields("channel").Value)
					Model = "" & rsInitDrivers.Fields("model").Value
					
				Else
					Max_Events = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Max_Events"))
					If Max_Events = 0 Then Max_Events = 5000
					eth_tcpport = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Physical_Address"))
					PollDriver(addr) = 1
					Connect_Type = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Connection_Type"))
					uspassword = "" & Read_Config("Controller_" & Driver_ID & "." & addr, "Password")
					If Trim(uspassword) = "" Then uspassword = "password"
					BR = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Baud_Rate"))
					PollDelay = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Poll_Delay"))
					PollDelay = "5000"
					Retry_count = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Retry_Count"))
					gwAddr = "" & Read_Config("Controller_" & Driver_ID & "." & addr, "EC_1_Name")
					threadID = Val("0" & Read_Config("Controller_" & Driver_ID & "." & addr, "Channel"))
					
					Model = Read_Config("Controller_" & Driver_ID & "." & addr, "Model")
					
				End If
				
				' The log shows the raw baud_rate value; the default of 80 is applied only after
				' this line.
				Add_List("Controller " & addr & " has IP " & gwAddr & ":" & BR)
				
				Controller(addr).IP = gwAddr
				If BR = 0 Then
					BR = 80
				End If
				Controller(addr).Serial_Num = ""
				Controller(addr).Firmware_Version = ""
				
				Controller(addr).IP = gwAddr
				Controller(addr).StatusTimer = 0
				Controller(addr).Num_Users = 0
				Controller(addr).Model = Model
				Controller(addr).Polly = 3
				' The channel number becomes a port name, so a channel value of 4 registers
				' "COM4".
				InovonicsManager.Instance.AddController(0, "COM" & threadID)
			End If
			
			gbl_errnum = 0
			
			If StandAlone_Mode = 0 Then
				rsInitDrivers.MoveNext()
				If rsInitDrivers.EOF Then Exit Do
			Else
				addr = addr + 1
				If addr > 254 Then Exit Do
			End If
		Loop 
		
		If StandAlone_Mode = 0 Then
			If Add_MCS Then rsInitDrivers.Close()
		End If
		Exit Sub
' Error 91 ends initialisation; any other error continues with the statement after the failing
' one.
err_I_Init: 
		errName = "err_I_Init"
		Call show_err("I_Init:  " & Err.Description)
		If Err.Number = 91 Then Exit Sub
		Resume Next
	End Sub
	
	''' <summary>
	''' Reads up to ten Monitor/Camera/Protocol entries from section s of
	''' camera&lt;Driver_ID&gt;.ini. A command is sent only when both camera and monitor are
	''' non-empty, and an empty slot does not stop the later ones.
	''' </summary>
	Public Sub Trigger_Camera(ByRef s As String)
		Dim i As Short
		Dim camera As String = ""
		Dim monitor As String = ""
		Dim protocol As String = ""
		
		
		i = 1
		Do While i <= 10
			monitor = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Monitor" & i)
			camera = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Camera" & i)
			protocol = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Protocol" & i)
			If camera <> "" And monitor <> "" Then
				If Display_MCS Then Add_List("CCTV Command: cam=" & camera & " mon=" & monitor & " protocol=" & protocol & "")
				send_vid_cmd(1, monitor & "", camera & "", protocol & "")
			End If
			
			i = i + 1
		Loop 
		
	End Sub
	''' <summary>
	''' Writes controller cc's status to \Status\ControllerNNN, with cc padded to three digits, so 7
	''' becomes Controller007.
	''' </summary>
	Public Sub Scrn_Controller(ByVal cc As UInteger)
		
		On Error GoTo err_Scrn_Controller
		
		Dim dti As String
		Dim i_Status As String
		Dim i_Type As Short
		
		
		Dim temp As String = ""
		Dim cstat As String = ""
		Dim cStatus As String = ""
		
		dti = Controller(cc).DateTime & "   " & Controller(cc).Status & "   0"
		
		' Writes two sub-status lines, each prefixed with the two-digit type ("00", "01") and a
		' fixed header, followed by that type's counts.
		For i_Type = 0 To 1
			i_Status = "Stat_Cntrl: " & i_Type
			cstat = ""
			Select Case i_Type
				
				Case 0
					cStatus = "12103   1 "
					cstat = "I-" & Controller(cc).Inputs & "   O-" & Controller(cc).Outputs
				Case 1
					cStatus = " 1453   1 "
					temp = ""
					cstat = ""
					cstat = "I-" & Controller(cc).Sensors & "   O-" & Controller(cc).Doors
					cstat = cstat & "   R-" & Controller(cc).DoorVerify
					cstat = cstat & "   T-" & Controller(cc).DoorTime
			End Select
			If cStatus <> "" Then
				cstat = cStatus & cstat
			Else
				cstat = ""
			End If
			Write_Info("Status_Controllers", "Sub_Status" & i_Type, Right("0" & i_Type, 2) & cstat, "\Status\Controller" & Right("000" & cc, 3))
		Next i_Type
		
		' A pending SCP queue overrides the user count. Text containing "Load", or an empty value,
		' is written as is; otherwise "12500" is written as "12,500 of 30,000".
		If Controller(cc).SCP_Que > 0 Then
			Write_Info("Status_Controllers", "crd_info", "100   Processing...", "\Status\Controller" & Right("000" & cc, 3))
		Else
			If InStr(Controller(cc).Num_Users, "Load") Or Controller(cc).Num_Users = "" Then
				
				
				Write_Info("Status_Controllers", "crd_info", "100   " & Controller(cc).Num_Users, "\Status\Controller" & Right("000" & cc, 3))
			Else
				Write_Info("Status_Controllers", "crd_info", "100   " & Format(Val("0" & Controller(cc).Num_Users), "#,###") & " of " & "30,000", "\Status\Controller" & Right("000" & cc, 3))
			End If
		End If
		
		Write_Info("Status_Controllers", "DT_Info", dti, "\Status\Controller" & Right("000" & cc, 3))
		Write_Info("Status_Controllers", "Serial_Num", Controller(cc).Serial_Num, "\Status\Controller" & Right("000" & cc, 3))
		Write_Info("Status_Controllers", "Comm_Info", "Port=1   Baud Rate=0   SCP Queue=", "\Status\Controller" & Right("000" & cc, 3))
		Write_Info("Status_Controllers", "Ver_Info", "Firmware:" & Controller(cc).Firmware_Version & "   Hardware:" & Controller(cc).Firmware_Version, "\Status\Controller" & Right("000" & cc, 3))
		' Resets this controller's Write_Status entry once its status has been written.
		Write_Status(cc) = 0
		Exit Sub
		
err_Scrn_Controller: 
		errName = "err_Scrn_Controller"
		' i_Status names the sub-status being built, so the logged error shows which pass failed.
		Call show_err("scrn_Controller:  (" & i_Status & ") " & Err.Description)
		Resume Next
	End Sub
	''' <summary>
	''' Stops the manager and detaches the event handler, logs event HS002 through the database or
	''' file logger depending on mode, and sets the driver's status to 0. It then clears the local
	''' status, command and buffer folders, shrinks the shared arrays, saves Utag_Counter, and ends
	''' the process.
	''' </summary>
	Public Sub Shutdown()
		On Error GoTo L0
		Dim i As UInteger
		Dim X As String = ""
		Dim Y As String = ""
		Dim l_info As String
		Dim [type] As Short
		
		For i = 0 To 254
			If Controller(i).Status = 1 Then
				X = ""
				Y = ""
				
			End If
		Next i
		InovonicsManager.Instance.Stop()
		RemoveHandler InovonicsManager.Instance.EventAvailable, AddressOf HandleISEvent
		If StandAlone_Mode = 0 Then
			l_info = Driver_ID & ""
			[type] = Val("0" & r_event_desc("HS002", "Log_Type"))
			I_logevent("0", l_info, "HS002", "", [type])
		Else
			l_info = Driver_ID & ""
			F_logevent("0", l_info, "HS002", "", Val("0" & r_event_desc("HS002", "Log_Type")))
		End If
		DB_Hardware.Execute(IS2_Lib.tsql("update [drivers] set status=0 where driver_id =" & Driver_ID))
		Set_ConneX(0)
		' Kill raises an error when no file matches, so each folder is checked with Dir first.
		If Dir(LocalPath & "\Status\*.*") <> "" Then Kill(LocalPath & "\Status\*.*")
		If Dir(LocalPath & "\Commands\*.*") <> "" Then Kill(LocalPath & "\Commands\*.*")
		If Dir(LocalPath & "\CBuffer\*.*") <> "" Then Kill(LocalPath & "\CBuffer\*.*")
		ReDim LastCardy(0)
		ReDim cardy(0)
		ReDim Bio1Cardy(0)
		ReDim Bio2Cardy(0)
		ReDim Macro_Done(0)
		ReDim Time_Reset(0)
		ReDim Elevator_Reset(0)
		IS2_Lib.WRITEsys1("OS", "UTAG", Utag_Counter)
		Shutdown_Flag = True
		End
		Exit Sub
		
L0: 
		errName = "err_MDIForm_Unload"
		Call show_err("Shutdown:  " & Err.Description)
		Resume Next
	End Sub
	
	Public Sub Scrn_Driver(ByVal cc As Short)
		On Error GoTo err_scrn_driver
		Dim dti As String
		
		' When ZULU_Time is set, GmtOffset seconds are subtracted to write UTC. With an offset of
		' -18000 and local time 10:00, the file shows 15:00, and the offset column shows -5 hours.
		GmtOffset = Get_GMT()
		If ZULU_Time = 0 Then
			dti = Now.ToString("MM/dd/yyyy") & "   " & Now.ToString("HH:mm:ss") & "   " & GmtOffset / 3600
		Else
			dti = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy") & "   " & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss") & "   " & GmtOffset / 3600
		End If
		
		Write_Info("Status_Drivers", "DT_Info", dti, "\Status\Driver")
		' Online_Count is written only while Process_Online_Flag is False.
		If Not Process_Online_Flag Then Write_Info("Status_Drivers", "Online_Count", CStr(Online_Count) & "", "\Status\Driver")
		dti = "Driver:" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & "   DLL:" & DllVersion
		
		Write_Info("Status_Drivers", "Version", dti, "\Status\Driver")
		
		Exit Sub
err_scrn_driver: 
		errName = "err_scrn_driver"
		Call show_err("scrn_Driver:  " & Err.Description)
		Resume Next
	End Sub
	
End Module
