' Driver-wide helpers in the shared DriverState module: opening and closing the two ADODB
' connections, queuing command and event files on disk, writing logs and INI values, and shutting
' the driver down. The routines share module-level state such as Driver_ID, LocalPath, RemotePath,
' Utag_Counter and the DB_Access and DB_Hardware connections. utag supplies the running number
' that keeps command and event file names distinct, and Shutdown saves that counter before ending
' the process. show_err stores the last error number in gbl_errnum, which db_err_proc reads later.
' The SQL routines rely on the connections that Set_ConneX(1) opens.
Option Strict Off
Option Explicit On

Partial Module DriverState
	
	''' <summary>
	''' Queues a refresh command for every workstation by inserting one workstations_cmd row per
	''' workstations row, each with the command text 'rc:'. With On Error Resume Next, a failed
	''' insert is skipped and the loop moves on to the next row.
	''' </summary>
	Public Sub WKS_ALL_HW_Refresh() ' Refresh All connections in the system
		' *****************************************************************************************
		' Name.........: WKS_ALL_HW_Refresh
		' Purpose......: Refresh All connections in the system for all parents and children
		' Date.........: 4.5.7
		' *****************************************************************************************
		On Error Resume Next
		
        Dim RS As New ADODB.Recordset
        
		Dim SQLInsert As String
		Dim wks_name As String
		
		RS.ActiveConnection = DB_Access
		RS.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
		RS.LockType = ADODB.LockTypeEnum.adLockOptimistic
		RS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
		RS.Open(IS2_Lib.TSQL("select description from workstations"))
		
		Do While RS.EOF <> True
			wks_name = "" & RS.Fields("description").Value
			' Doubling each single quote keeps a description such as O'Hara inside the SQL string
			' literal.
			SQLInsert = IS2_Lib.TSQL("insert into workstations_cmd (Description,command) values ('" & Replace(wks_name, "'", "''") & "','rc:')")
			DB_Access.Execute(SQLInsert)
			RS.MoveNext()
		Loop 
		RS.Close()
	End Sub
	
	''' <summary>
	''' Takes the driver offline in a fixed order and then ends the process. The database writes for
	''' each controller come before Set_ConneX(0), because that call closes the connections.
	''' </summary>
	Public Sub Shutdown() ' Unload form if all else fails and force shutdown - do not use unless there is an emergency
		' *****************************************************************************************
		' Name.........: Shutdown
		' Date.........: 4.5.10
		' *****************************************************************************************
		On Error GoTo err_MDIForm_Unload
		
		Dim SQLInsert As String
		Dim sZero As String
		Dim sSerial As String
		Dim dev_address As Integer
		
        sZero = ""
		sSerial = ""
		' Only slots whose Status is 1 are taken offline. Each one is dropped from the video
		' manager, marked cstatus=0 under the address "DriverID.slot", and given the state "0|"
		' plus its last DateTime.
		For dev_address = 0 To 254
			If Controller(dev_address).Status = 1 Then
				Call ISVideoInterface.GeneralVideoManager.Instance.RemoveController(dev_address)
				SQLInsert = IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & CStr(Driver_ID) & "." & CStr(dev_address) & "'")
				DB_Hardware.Execute(SQLInsert)
				Call IS2_Lib.Update_State("0|" & Controller(dev_address).DateTime, CStr(Driver_ID) & "." & CStr(dev_address))
				sZero = ""
				sSerial = ""
			End If
		Next 
		' The same HS002 event goes to I_logevent when running against the database, or to
		' F_logevent in stand-alone mode. In the F_logevent call the log type is passed as a
		' string.
		If StandAlone_Mode = 0 Then
			Call I_logevent("0", CStr(Driver_ID), "HS002", "", Val("0" & r_event_desc("HS002", "Log_Type")), "")
		Else
			Call F_logevent("0", CStr(Driver_ID), "HS002", "", CStr(Val("0" & r_event_desc("HS002", "Log_Type"))))
		End If
		Call Set_ConneX(0)
		' Each Kill is guarded by Dir, so an empty folder does not raise an error.
		If Dir(LocalPath & "\Status\*.*") <> "" Then Kill(LocalPath & "\Status\*.*")
		If Dir(LocalPath & "\Commands\*.*") <> "" Then Kill(LocalPath & "\Commands\*.*")
		If Dir(LocalPath & "\CBuffer\*.*") <> "" Then Kill(LocalPath & "\CBuffer\*.*")
		' Each per-controller array is cut back to a single element, which releases its contents
		' before the process ends.
		ReDim TimeY(0)
		ReDim TimeL(0)
		ReDim ava_ram(0)
		ReDim tot_ram(0)
		ReDim HardwareVersion(0)
		ReDim SoftwareVersion(0)
		ReDim LastCardy(0)
		ReDim cardy(0)
		ReDim Bio1Cardy(0)
		ReDim Bio2Cardy(0)
		ReDim Macro_Done(0)
		ReDim Time_Reset(0)
		ReDim Elevator_Reset(0)
		
        ' Saving the counter under OS/UTAG lets file numbering carry on from this value.
        Call IS2_Lib.WriteSys2("OS", "UTAG", CStr(Utag_Counter), 0)
		Shutdown_Flag = True
		
		End
		Exit Sub
err_MDIForm_Unload: 
		' Setting errName to this value stops show_err from calling Shutdown again while Shutdown
		' itself is failing. Resume Next then continues with the next step of the teardown.
		errName = "err_MDIForm_Unload"
		Call show_err("Shutdown:  " & Err.Description)
		Resume Next
	End Sub
	
	''' <summary>
	''' Reports the driver itself as up by writing the state "1|" plus a "yyyy-MM-dd HH:mm:ss" stamp
	''' under the key Driver_ID.
	''' </summary>
	Public Sub Scrn_Driver(cc As Short)
		' *****************************************************************************************
		' Name.........: Scrn_Driver
		' Purpose......: This screen tells us all the bits for each board that are on.
		' Date.........: 4.5.5
		' Update.......: 4.5.6 - use generic type name
		' *****************************************************************************************
		Dim G_err As String
		Dim sZero As String
		Dim sSerial As String
		
		On Error GoTo err_scrn_driver
		sZero = ""
		sSerial = ""
		GmtOffset = Get_GMT()
		' When ZULU_Time is nonzero, the stamp is shifted by -GmtOffset seconds. For example, a
		' GmtOffset of 3600 moves 10:00:00 back to 09:00:00.
		If ZULU_Time = 0 Then
			G_err = Now.ToString("yyyy-MM-dd") & " " & Now.ToString("HH:mm:ss")
		Else
			G_err = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("yyyy-MM-dd") & " " & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss")
		End If

        Call IS2_Lib.Update_State("1|" & G_err, CStr(Driver_ID) & "")
        Exit Sub
		
err_scrn_driver: 
		errName = "err_scrn_driver"
		Call show_err("scrn_Driver:  " & Err.Description)
		Resume Next
	End Sub
	
	''' <summary>
	''' Writes msg as a single line into a command file under p\Commands. The file name is 30304
	''' followed by the next utag value and a three-character extension.
	''' </summary>
	Public Sub Send_Driver_Cmd(p As String, msg As String, c As Short, Optional ByRef ext As String = "")
		' *****************************************************************************************
		' Name.........: Send_Driver_Cmd
		' Purpose......: Put driver commands in the right place
		' Parameters...: p as string, msg as string, c as short, optional ext as string
		' Date.........: 4.5.11
		' *****************************************************************************************
		Dim D_err As String
		Dim DF As Short
		Dim tagValue As Integer
		Dim C_filename As String

        On Error Resume Next

        D_err = ""
		DF = FreeFile()
		tagValue = utag()
		' The extension is the first three characters of ext followed by the zero-padded value of
		' c. For example, ext "" with c=7 gives "007", and ext "ab" with c=7 gives "ab007", cut
		' down to "ab0". Because ext is ByRef, the caller's variable gets the result.
		ext = Left(ext & CStr(Right("000" & c, 3)), 3)
		C_filename = CStr(30304) & CStr(tagValue) & "." & ext
		FileOpen(DF, p & "\Commands\" & C_filename, OpenMode.Output)
		PrintLine(DF, msg)
		FileClose(DF)
		FileCopy(p & "\" & C_filename, p & "\Commands\" & C_filename)
		Kill(p & "\" & C_filename)
	End Sub
	
	''' <summary>
	''' Does nothing in stand-alone mode. With beX=1 it builds fresh access and hardware
	''' connections, taking each connection string from the OS section via ReadSys2. Any other value
	''' closes both connections.
	''' </summary>
	Public Sub Set_ConneX(ByVal beX As Short)
		' *****************************************************************************************
		' Name.........: Set_Connex
		' Purpose......: Sets DB Connection
		' Parameters...: byval beX as short - if 1 then connect, else close the conenction
		' Date.........: 4.5.3
		' *****************************************************************************************
		Dim DF As Short
		On Error GoTo Nx_Event_Err
		
		If StandAlone_Mode = 0 Then
			Data_Error = False
			If beX = 1 Then
				DB_CNX.StrCnn = ""
                DB_Access = New ADODB.Connection
                DB_CNX.Cnn_Access = IS2_Lib.ReadSys2("OS", "Cxn_Access_Control", 0)
                DB_Access.Open(DB_CNX.Cnn_Access, DB_UserName, DB_Password)
                ' The application role is applied only when SQL_AppRole and SQL_Server are both 1.
                If SQL_AppRole = 1 And SQL_Server = 1 Then Call IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
                DB_Hardware = New ADODB.Connection
                DB_CNX.Cnn_Hardware = IS2_Lib.ReadSys2("OS", "Cxn_Hardware", 0)
				DB_Hardware.Open(DB_CNX.Cnn_Hardware, DB_UserName, DB_Password)
				If SQL_AppRole = 1 And SQL_Server = 1 Then Call IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)

                Call IS2_Lib.Init_CXN("access", 1, 0)
                Call IS2_Lib.Init_CXN("hardware", 1, 0)
			Else

                DB_Access.Close()
                DB_Hardware.Close()
			End If
		End If
		Exit Sub
		
Nx_Event_Err: 
		
        ' Every failure is logged. For a failed open (beX=1), Data_Error_Time is set to a
        ' "MM/dd/yyyy:hh:mm" stamp and the sub ends without resuming. For a failed close, Resume
        ' Next continues with the next statement.
        Call err_Log("Data Error occured in Set_Connex")
        If Display_MCS Then Call Add_List("!!!!!!  Data Error " & CStr(Err.Number) & "- " & Err.Description)
        DF = FreeFile()
        If DF > 0 And beX = 1 Then
            If Data_Error_Time <> Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm") Then
                Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")

            End If
        Else
            Resume Next
        End If
	End Sub
	
	''' <summary>
	''' Writes key fld with value dta into section APPname of the INI file LocalPath\DB, using
	''' WritePrivateProfileString. Any error is ignored.
	''' </summary>
	Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
		' *****************************************************************************************
		' Name.........: Write_Info
		' Purpose......: Write INI info
		' Date.........: 3/3/13
		' *****************************************************************************************
		Dim n As Integer
		Dim n_ini As String
		
		On Error GoTo WR_Err
		n_ini = LocalPath & "\" & DB
		n = WritePrivateProfileString(APPname, fld, dta, n_ini)
		Exit Sub
		
WR_Err: 
		Resume Next
	End Sub
	
	''' <summary>
	''' Same as Write_Info, except filename is used as the full INI path instead of being placed
	''' under LocalPath.
	''' </summary>
	Public Sub Write_Info2(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
		' *****************************************************************************************
		' Name.........: Write_Info2
		' Purpose......: Write "filename" INI info
		' Date.........: 3/3/13
		' *****************************************************************************************
		Dim n As Integer
		
		On Error GoTo WR_Err
		n = WritePrivateProfileString(APPname, fld, dta, filename)
		Exit Sub
		
WR_Err: 
		Resume Next
	End Sub
	
	''' <summary>
	''' Writes msg, passed through xKeyHide, to a local file and then copies it into
	''' RemotePath\Events, so the file appears there whole. o=0 makes a .evn file and any other
	''' value makes a .aln file. There is no error handler, so a failure is raised to the caller.
	''' </summary>
	Public Sub Write_EventAlarm(ByVal msg As String, ByVal o As Short)
		' *****************************************************************************************
		' Name.........: Write_EventAlarm
		' Purpose......: Writes The driver events and alarms
		' Update.......: 2.21.11 - change event number
		' *****************************************************************************************
		Dim DF As Short
		Dim D_err As String
		Dim filename As String
		
		D_err = ""
		filename = ""
		DF = FreeFile()
		
		If DF > 0 Then
			If o = 0 Then
				filename = CStr(Driver_ID) & "_" & utag() & ".evn"
			Else
				filename = CStr(Driver_ID) & "_" & utag() & ".aln"
			End If
			
			D_err = IS2_Lib.xKeyHide(msg, "IMY")
			FileOpen(DF, LocalPath & "\" & filename, OpenMode.Output)
			PrintLine(DF, D_err)
			FileClose(DF)
			FileCopy(LocalPath & "\" & filename, RemotePath & "\" & "Events" & "\" & filename)
			Kill(LocalPath & "\" & filename)
		End If

    End Sub
	
	''' <summary>
	''' Returns a start and end rule as "year month day 2 0 0 year month day 1 0 0", found by
	''' scanning a seven-day window for a given weekday. Case 1 uses the second Sunday of March
	''' (days 8 to 14) and the first Sunday of November. For example, if March 8 is a Wednesday,
	''' StartDay becomes 12.
	''' </summary>
	Public Function DaylightSaving(Y As Short, dsm As Short) As String
		' *****************************************************************************************
		' Name.........: DaylightSaving
		' Date.........: 4.7.2?
		' *****************************************************************************************
		Dim p_date As Short
		Dim UD_Flag As Short
		Dim ds As String
		Dim StartDay As Short
		Dim dayIndex As Short
		
		ds = ""
		On Error Resume Next
		
		p_date = CShort(Y)
		
		
		Select Case dsm
			Case 1
				For dayIndex = 8 To 14
					If Weekday(CDate("3/" & dayIndex & "/" & p_date), FirstDayOfWeek.Sunday) = 1 Then
						StartDay = dayIndex
						Exit For
					End If
				Next 
				For dayIndex = 1 To 7
					If Weekday(CDate("11/" & dayIndex & "/" & p_date), FirstDayOfWeek.Sunday) = 1 Then
						UD_Flag = dayIndex
						Exit For
					End If
				Next 
				ds = CStr(p_date) & " 3 " & CStr(StartDay) & " 2 0 0 " & CStr(p_date) & " 11 " & CStr(UD_Flag) & " 1 0 0"
			' Here the period crosses the year boundary: it starts on the first Sunday of October
			' in year Y and ends on the first Sunday of April in Y+1.
			Case 2
				
				For dayIndex = 1 To 7
					If Weekday(CDate("10/" & dayIndex & "/" & p_date), FirstDayOfWeek.Sunday) = 1 Then
						StartDay = dayIndex
						Exit For
					End If
				Next 
				For dayIndex = 1 To 7
					If Weekday(CDate("4/" & dayIndex & "/" & (p_date + 1)), FirstDayOfWeek.Sunday) = 1 Then
						UD_Flag = dayIndex
						Exit For
					End If
				Next 
				ds = CStr(p_date) & " 10 " & CStr(StartDay) & " 2 0 0 " & CStr(p_date + 1) & " 4 " & CStr(UD_Flag) & " 1 0 0"
			' Values 3 to 5 share one rule. The scan counts down from the 31st, so the first match
			' is the last Sunday of March, and likewise for October.
			Case 3 To 5
				
				For dayIndex = 31 To 25 Step -1
					If Weekday(CDate("3/" & dayIndex & "/" & p_date), FirstDayOfWeek.Sunday) = 1 Then
						StartDay = dayIndex
						Exit For
					End If
				Next 
				For dayIndex = 31 To 25 Step -1
					If Weekday(CDate("10/" & dayIndex & "/" & p_date), FirstDayOfWeek.Sunday) = 1 Then
						UD_Flag = dayIndex
						Exit For
					End If
				Next 
				ds = CStr(p_date) & " 3 " & CStr(StartDay) & " 2 0 0 " & CStr(p_date) & " 10 " & CStr(UD_Flag) & " 1 0 0"
			Case 6
				
				For dayIndex = 30 To 24 Step -1
					' With Sunday as day 1, Weekday returns vbFriday (6) or vbThursday (5). This
					' case therefore picks the last Friday of April and the last Thursday of
					' September.
					If Weekday(CDate("4/" & dayIndex & "/" & p_date), FirstDayOfWeek.Sunday) = vbFriday Then
						StartDay = dayIndex
						Exit For
					End If
				Next 
				For dayIndex = 30 To 24 Step -1
					If Weekday(CDate("9/" & dayIndex & "/" & p_date), FirstDayOfWeek.Sunday) = vbThursday Then
						UD_Flag = dayIndex
						Exit For
					End If
				Next 
				ds = CStr(p_date) & " 4 " & CStr(StartDay) & " 2 0 0 " & CStr(p_date) & " 9 " & CStr(UD_Flag) & " 1 0 0"
			Case Else
				' Any other dsm value gets this fixed string.
				ds = "1980 1 1 1 0 0 1980 12 1 1 0 0"
		End Select
		DaylightSaving = ds
	End Function
	
    ''' <summary>
    ''' Counts up to 32000 and then wraps. A counter at 32000 becomes 32001, is reset to 0, and 0 is
    ''' returned, so the values run 1 to 32000 and then 0.
    ''' </summary>
    Public Function utag() As Integer
        ' *****************************************************************************************
        ' Name.........: utag
        ' Purpose......: generate special identifier
        ' Returns......: integer
        ' Date.........: 2/26/10
        ' *****************************************************************************************

        Utag_Counter = Utag_Counter + 1
        If Utag_Counter > 32000 Then Utag_Counter = 0
        utag = Utag_Counter
    End Function
	
	''' <summary>
	''' Sums each digit times 2 raised to its distance from the right end. For example, "101" gives
	''' 1*4 + 0*2 + 1*1 = 5. Each character goes through Val, so a non-binary digit still adds its
	''' own value times that weight.
	''' </summary>
	Public Function bintodec(ByVal s As String) As Short
		' *****************************************************************************************
		' Name.........: bintodec
		' Purpose......: returns decimal value of binary
		' Date.........: 4.26.16
		' *****************************************************************************************
		Dim x As Short
		Dim sz As Short
		
		bintodec = 0
		sz = Len(s)
		For x = 1 To sz
			bintodec = bintodec + (Val(Mid(s, x, 1)) * 2 ^ (Len(s) - x))
		Next 
	End Function
	
	''' <summary>
	''' Builds an eight-character bit string from the top bit down, subtracting each power of two
	''' that fits. For example, 5 gives "00000101". d is ByRef and ends up holding the remainder. A
	''' value above 255 gives "11111111" and leaves the excess in d, for example 45 for 300.
	''' </summary>
	Public Function dectobin(ByRef d As Short) As String
		' *****************************************************************************************
		' Name.........: dectobin
		' Purpose......: returns binary value of decimal
		' Date.........: 4.26.16
		' *****************************************************************************************
		Dim b As Short
		Dim t As Short
		Dim d_err As String

        d_err = ""
		For b = 7 To 0 Step -1
			t = d - 2 ^ b
			If t >= 0 Then
                d_err = d_err & "1"
                d = t
            Else
                d_err = d_err & "0"
            End If
        Next
		dectobin = d_err
	End Function
	
	Public Sub show_err(ByVal j As String)
		' *****************************************************************************************
		' Name.........: show_err
		' Purpose......: logs the error and shuts down on fatal database errors
		' Parameters...: j as string
		' Date.........: 9.30.13
		' *****************************************************************************************
		gbl_errnum = Err.Number
		If Display_MCS Then Call Add_List(CStr(gbl_errnum) & ":  " & j)
		Select Case gbl_errnum
			' With SQL_Server = 1, these two error numbers shut the driver down and end the
			' process; any other number is only logged. An error inside Shutdown itself is only
			' logged, as Shutdown goes on to its own End.
			Case - 2147467259
                If SQL_Server = 1 And errName <> "err_MDIForm_Unload" Then
                    Call Shutdown()
                    End
                End If
			Case - 2147217846
                If SQL_Server = 1 And errName <> "err_MDIForm_Unload" Then
                    Call Shutdown()
                    End
                End If

        End Select
    End Sub
	
	''' <summary>
	''' Appends m to RemotePath\Drivers\30304-&lt;Driver_ID&gt;.log, with a timestamp in brackets.
	''' Nothing is written unless Debug_Mode is above 0.
	''' </summary>
	Public Sub Add_List(ByVal m As String)
		' *****************************************************************************************
		' Name.........: Add_List
		' Purpose......: Writes to logfile
		' Parameters...: m as string
		' Locals.......: N/A
		' Date.........: ?
		' *****************************************************************************************
        Dim d As String
		Dim df As Integer
		
		On Error Resume Next
		
		If Debug_Mode > 0 Then
			df = FreeFile()
			FileOpen(df, RemotePath & "\Drivers\" & CStr(30304) & "-" & CStr(Driver_ID) & ".log", OpenMode.Append)
			If ZULU_Time = 0 Then
				d = "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  "

            Else
                GmtOffset = Get_GMT()
                d = "(" & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  "
            End If
            PrintLine(df, d & m)
            FileClose(df)
        End If
    End Sub
    ''' <summary>
    ''' Returns True for the four listed error numbers, logs them, and clears gbl_errnum. A second
    ''' call therefore returns False until show_err records a new error.
    ''' </summary>
    Public Function db_err_proc() As Boolean
        ' *****************************************************************************************
        ' Name.........: db_err_proc
        ' Purpose.....: if this error then log and act accordingly
        ' Date.........: 12.01.04
        ' *****************************************************************************************

        Select Case gbl_errnum

            Case 3420, 91, -2147217864, 3704
                db_err_proc = True
                Add_List("*** DB Error " & CStr(gbl_errnum) & " Procedure ***")
                gbl_errnum = 0
            Case Else
                db_err_proc = False
        End Select
    End Function
End Module
