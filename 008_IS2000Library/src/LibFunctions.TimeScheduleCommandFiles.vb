' Builds time-schedule download commands for polled controllers and places them in each driver's
' Commands folder. I_Time walks every driver, then the matching controllers on that driver, then
' the time-schedule rows of each controller's region in schedule-and-interval order, writing
' "1103" lines to a local temporary file. The line layout depends on the controller type, and the
' file is copied to the driver folder only when something was written. Database errors and
' cancellation are checked inside the loops, and any run-time error is shown before execution
' resumes.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class LibFunctions
	
	
	
	
	''' <summary>
	''' An SCP_ADR of "I" selects every polled controller of the listed types on each driver. Any
	''' other value is matched against the controller address, with single quotes doubled so it
	''' stays one SQL literal.
	''' </summary>
	Public Sub I_Time(ByVal SCP_ADR As String)
		On Error GoTo I_Time_err
		
		Dim RS_DR As ADODB.Recordset
		Dim RS_REG As ADODB.Recordset
		Dim RS_DayType As ADODB.Recordset
		Dim temp As String
		
		Dim FF As Short
		Dim CMT_SEQ As Short
		
		Dim day_array As String
		Dim Dec_val As Double
		Dim rCnt As Short
		Dim st, et As Short
		Dim intervals, holiday_text As String
		
		Dim back_memory As Double
		Dim back_rem As Short
		Dim back_drive As Short
		Dim drv_path As String
		Dim ts_id As Short
		
		
		RS_DR = New ADODB.Recordset
		RS_DR.ActiveConnection = DB_Hardware
		RS_DR.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
		RS_DR.LockType = ADODB.LockTypeEnum.adLockOptimistic
		RS_DR.CursorLocation = ADODB.CursorLocationEnum.adUseClient
		RS_DR.Open(TSQL("select driver_id from Drivers"))
		gbl_errnum = 0
		
		Do While Not RS_DR.EOF
			If db_err_proc() Then
				hide_ani()
				Exit Sub
			End If
			
			' Prefixing "0" makes an empty or null driver id read as 0 instead of failing in Val.
			back_drive = Val("0" & RS_DR.Fields("driver_id").Value)
			drv_path = RemotePath & "\Drivers\" & back_drive
			
			RS_REG = New ADODB.Recordset
			RS_REG.ActiveConnection = DB_Hardware
			RS_REG.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
			RS_REG.LockType = ADODB.LockTypeEnum.adLockOptimistic
			RS_REG.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			If SCP_ADR = "I" Then
				RS_REG.Open(TSQL("select * from controllers " & "where poll = 1 " & "and (controller_type = '12000' or controller_type = '16000' or controller_type like '19%' or controller_type like '24%' or controller_type like '22%') and driver_id = " & back_drive))
			Else
				RS_REG.Open(TSQL("select * from controllers where address = '" & Replace(SCP_ADR, "'", "''") & "' and poll = 1 and (controller_type = '12000' or controller_type = '16000' or controller_type like '19%' or controller_type like '24%' or controller_type like '22%') and driver_id = " & back_drive))
			End If
			
			If Not RS_REG.EOF Then
				DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31911)
				gbl_errnum = 0
				
				Do While Not RS_REG.EOF
					If db_err_proc() Then
						hide_ani()
						Exit Sub
					End If
					
					back_rem = Val("0" & RS_REG.Fields("CONTROLLER_ADDRESS").Value)
					Dim region As Short
					' The region is looked up by the "driver.controller" pair, so driver 2 and
					' controller 5 give "2.5". It decides which schedule rows are sent.
					region = Region_Return(back_drive & "." & back_rem)
					Dim phys_addr As Short = Val("0" & RS_REG.Fields("PHYSICAL_ADDRESS").Value)
					Dim [ctype] As Short = Val(RS_REG.Fields("controller_type").Value)
					
					
					
					DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31911) & " " & "(" & back_drive & "." & back_rem & ")"
					FF = FreeFile
					' The temporary name joins the controller address with RandNum, so files for
					' different controllers do not collide in LocalPath.
					FileOpen(FF, LocalPath & "\time" & back_rem & RandNum & ".tmp", OpenMode.Output)
					back_memory = 0
					RS_DayType = New Recordset
					RS_DayType.ActiveConnection = db_access
					RS_DayType.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
					RS_DayType.LockType = ADODB.LockTypeEnum.adLockOptimistic
					RS_DayType.CursorLocation = ADODB.CursorLocationEnum.adUseClient
					' Ordering by schedule id and then interval is what lets the inner loops group
					' consecutive rows into one schedule line.
					RS_DayType.Open(TSQL("select * FROM timeschedules " & "where region_id = " & region & " " & "order by timeschedule_id, [interval]"))
					CMT_SEQ = 0
					gbl_errnum = 0
					
					Do While Not RS_DayType.EOF
						If db_err_proc() Then
							hide_ani()
							Exit Sub
						End If
						
						ts_id = RS_DayType.Fields("timeschedule_id").Value
						
						Select Case [ctype]
							Case 12000, 16000, 19000, 22000
								
								temp = "1103 " & back_memory & " " & back_rem & " " & ts_id & " 2 12"
								intervals = ""
								
								' At most 12 intervals go on one line. The loop stops early when
								' the rows end or the next row belongs to another schedule.
								For rCnt = 1 To 12
									' A schedule with more than 12 rows spills over. After the
									' twelfth row the For ends, the outer loop reads the next row
									' with the same id, and a second line is written for that
									' schedule.
									If Not RS_DayType.EOF AndAlso ts_id = RS_DayType.Fields("timeschedule_id").Value Then
										st = 0
										et = 0
										
										' Times are stored as HHMM. The value is padded to four
										' digits and turned into minutes since midnight, so 830
										' becomes "0830", giving 8*60+30 = 510.
										st = 60 * Val(VB.Left(VB.Right("0000" & RS_DayType.Fields("begin_time").Value, 4), 2)) + Val(VB.Right(VB.Right("0000" & RS_DayType.Fields("begin_time").Value, 4), 2))
										et = 60 * Val(VB.Left(VB.Right("0000" & RS_DayType.Fields("end_time").Value, 4), 2)) + Val(VB.Right(VB.Right("0000" & RS_DayType.Fields("end_time").Value, 4), 2))
										
										' The mask is a 16-character bit string made of eight
										' holiday bits, a zero, and then one digit each for
										' Saturday down to Sunday. Each day digit is the first
										' character of its field, so an empty field counts as 0.
										' With holiday 0 and Monday to Friday set, it reads
										' "0000000000111110".
										holiday_text = VB.Right("00000000" & Dec2Bin(Val("0" & RS_DayType.Fields("holiday").Value)), 8) & "0" & VB.Left(RS_DayType.Fields("saturday").Value & "0", 1) & VB.Left(RS_DayType.Fields("friday").Value & "0", 1) & VB.Left(RS_DayType.Fields("thursday").Value & "0", 1) & VB.Left(RS_DayType.Fields("wednesday").Value & "0", 1) & VB.Left(RS_DayType.Fields("tuesday").Value & "0", 1) & VB.Left(RS_DayType.Fields("monday").Value & "0", 1) & VB.Left(RS_DayType.Fields("sunday").Value & "0", 1)
										
										' A row whose start and end are both midnight sends an
										' all-zero mask, whatever days are ticked.
										If Val("" & st) = 0 And Val("" & et) = 0 Then
											holiday_text = StrDup(16, "0")
										End If
										
										Dec_val = 0
										Dec_val = Hex2Dec(Bin2Hex(holiday_text))
										' Each interval adds its mask, start minutes and end
										' minutes, in that order.
										intervals = intervals & " " & Dec_val & " " & st & " " & et & " "
										RS_DayType.MoveNext()
									Else
										Exit For
									End If
								Next 
								
								day_array = temp & intervals
								PrintLine(FF, day_array)
								
								
							Case 24000
								temp = "1103 " & back_memory & " " & back_rem & " " & ts_id
								intervals = ""
								
								rCnt = 1
								' This type always gets exactly five intervals. Absent ones are
								' padded with zeros, and the times are sent as stored, not
								' converted to minutes. Past the last row the id reads as -1, which
								' matches no schedule.
								Do 
									
									Dec_val = If(RS_DayType.EOF, -1, RS_DayType.Fields("timeschedule_id").Value)
									If ts_id = Dec_val Then
										st = Val("0" & RS_DayType.Fields("begin_time").Value)
										et = Val("0" & RS_DayType.Fields("end_time").Value)
										holiday_text = "0 0 0 0 0 0 0 0"
										' Here the holiday field contributes only the last digit
										' of its binary form, followed by each weekday flag as its
										' own number, Saturday first.
										holiday_text = VB.Right("00000000" & Dec2Bin(Val("0" & RS_DayType.Fields("holiday").Value)), 1) & " " & Val("0" & RS_DayType.Fields("saturday").Value) & " " & Val("0" & RS_DayType.Fields("friday").Value) & " " & Val("0" & RS_DayType.Fields("thursday").Value) & " " & Val("0" & RS_DayType.Fields("wednesday").Value) & " " & Val("0" & RS_DayType.Fields("tuesday").Value) & " " & Val("0" & RS_DayType.Fields("monday").Value) & " " & Val("0" & RS_DayType.Fields("sunday").Value)
										intervals = intervals & " " & rCnt & " " & st & " " & et & " " & holiday_text
										RS_DayType.MoveNext()
									Else
										st = 0
										et = 0
										holiday_text = "0 0 0 0 0 0 0 0"
										intervals = intervals & " " & rCnt & " " & st & " " & et & " " & holiday_text
									End If
									
									rCnt = rCnt + 1
								Loop While rCnt <= 5
								PrintLine(FF, temp & intervals)
								
								' Rows of this schedule past the fifth are skipped, so the outer
								' loop resumes at the next schedule.
								Dec_val = If(RS_DayType.EOF, -1, RS_DayType.Fields("timeschedule_id").Value)
								Do While ts_id = Dec_val
									If RS_DayType.EOF Then Exit Do
									RS_DayType.MoveNext()
									Dec_val = If(RS_DayType.EOF, -1, RS_DayType.Fields("timeschedule_id").Value)
								Loop 
							Case Else
								' Other models of these types get no line, so their file stays empty.
								RS_DayType.MoveNext()
						End Select
						
						' The progress meter follows the schedule id divided by 100.
						DLMeter_Val(ts_id / 100)
					Loop 
					FileClose(FF)
					' Files left empty are not copied, such as those for types that write no line
					' or for regions with no schedules. The target name ends in the three-digit
					' controller number, so controller 7 gives "time007_D.007" after the lastmod
					' and computer-name prefix.
					If FileLen(LocalPath & "\time" & back_rem & RandNum & ".tmp") > 0 Then
						FileCopy(LocalPath & "\time" & back_rem & RandNum & ".tmp", drv_path & "\Commands\" & lastmod() & ComputerName & "time" & VB.Right("000" & back_rem, 3) & "_D." & VB.Right("000" & back_rem, 3))
					End If
					' The local temporary file is deleted whether or not it was copied.
					Kill(LocalPath & "\time" & back_rem & RandNum & ".tmp")
					RS_REG.MoveNext()
					
					' Cancellation is checked after each controller and again after each driver,
					' and either check ends the whole download.
					If Cancel_Flag Then
						Cancel_All()
						Cancel_Download = True
						hide_ani()
						Exit Sub
					End If
				Loop 
				RS_DayType.Close()
			End If
			
			RS_DR.MoveNext()
			
			If Cancel_Flag Then
				Cancel_All()
				Cancel_Download = True
				hide_ani()
				Exit Sub
			End If
			IS2Props_DoEvents()
		Loop 
		
		RS_REG.Close()
		DLMeter_MSG = ""
		hide_ani()
		Exit Sub
		
I_Time_err: 
		' Resume Next continues with the statement after the failing one, so a failed open or copy
		' does not end the run.
		SHOW_ERR(Err.Number, Err.Description)
		Resume Next
	End Sub
End Class
