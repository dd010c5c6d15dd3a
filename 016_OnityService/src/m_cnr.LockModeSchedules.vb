Option Strict Off
Option Explicit On
Imports System.Threading
Partial Module m_cnr

	''' <summary>
	''' Builds the automatic lock-mode list for one controller. Each usable entry gives two items
	''' per time window: one at the window's start and one at its end. That is at most 32 entries ×
	''' 5 intervals × 2 = 320 items, sorted before they are returned.
	''' </summary>
	Public Function Build_lockModeSchedules(ByVal cnr As String, ByVal LockNID As UInteger) As List(Of OnityInterface.OnityAutomaticLockMode)
		Dim LockModeSchedules As New List(Of OnityInterface.OnityAutomaticLockMode)
		Dim Auto_Lock_Sched_RS As ADODB.Recordset
		Dim Lock_Mode_A As String
		Dim Lock_Mode_B As String
		Dim PDA_drive_id As UInteger
		Dim Lock_ID As UInteger
		Dim PDA_Data As String
		Dim PDA_Parts() As String
		Dim Auto_Lock_Index As Integer
		Dim NextTimeschedule As Integer
		Dim LockModeSched As New OnityInterface.OnityAutomaticLockMode
		' The region key is "<Driver_ID>.<cnr>". It filters every timeschedules query below to
		' this controller's region.
		PDA_drive_id = OS.IS2_Lib.Region_Return(CStr(Driver_ID) & "." & cnr)
		Lock_ID = LockNID
		
		LockModeSchedules = New List(Of OnityInterface.OnityAutomaticLockMode)
		' Keys 1 to 32 of the MPG section are read from PDA.nnn, where cnr is padded to three
		' digits ("7" gives PDA.007). Missing or short entries are skipped, so gaps are allowed.
		For Auto_Lock_Index = 1 To 32
			'Get the PDA autolock record
			PDA_Data = Trim(OS.IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_ID & "\Data\PDA." & Right("000" & cnr, 3), "MPG", "" & Auto_Lock_Index))
			If PDA_Data = "" Then Continue For
			PDA_Parts = Split(PDA_Data, " ")
			' Fields 4, 5 and 6 are read below, so at least seven space-separated fields are
			' needed. Runs of spaces create empty fields and shift the positions.
			If UBound(PDA_Parts) < 6 Then Continue For
			' A new recordset is made per entry and reused for all five interval queries.
			Auto_Lock_Sched_RS = New ADODB.Recordset
			With Auto_Lock_Sched_RS
				.ActiveConnection = DB_Access
				.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
				.LockType = ADODB.LockTypeEnum.adLockOptimistic
				.CursorLocation = ADODB.CursorLocationEnum.adUseClient
				' Each timeschedule can have up to five intervals. A missing interval just yields
				' no rows.
				For NextTimeschedule = 1 To 5
					' Prefixing "0" makes an empty or non-numeric field read as 0, so the query
					' still runs. For example, "12" becomes "012", which is 12.
					.Open(OS.TSQL("select * from timeschedules where timeschedule_ID =" & Val("0" & PDA_Parts(4)) & " and [interval]=" & NextTimeschedule & " and region_id =" & PDA_drive_id))
					If Not .EOF Then
						'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						Lock_Mode_A = Right("0000" & Auto_Lock_Sched_RS.Fields("begin_time").Value, 4)
						'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						Lock_Mode_B = Right("0000" & Auto_Lock_Sched_RS.Fields("end_time").Value, 4)
						' A window whose begin and end times are equal adds no items at all.
						If Lock_Mode_A <> Lock_Mode_B Then
							LockModeSched = New OnityInterface.OnityAutomaticLockMode
							' Times are padded to four characters, so 730 becomes "0730", which
							' gives 07 hours and 30 minutes. Byte.Parse throws if those characters
							' are not digits, for example "7:30".
							LockModeSched.startMinutes = Byte.Parse(Right(Lock_Mode_A, 2))
							LockModeSched.startHours = Byte.Parse(Left(Lock_Mode_A, 2))

							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.monday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("monday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.tuesday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("tuesday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.wedensday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("wednesday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.thursday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("thursday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.friday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("friday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.saturday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("saturday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.sunday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("sunday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.holiday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("holiday").Value))

							' The start item takes its mode from field 6. A value outside 1 to 7
							' leaves mode as a new OnityAutomaticLockMode has it.
							Select Case Val("0" & PDA_Parts(6))
								Case 1
									LockModeSched.mode = OnityInterface.LockMode.InOut
								Case 2
									LockModeSched.mode = OnityInterface.LockMode.Egress
								Case 3
									LockModeSched.mode = OnityInterface.LockMode.Access
								Case 4
									LockModeSched.mode = OnityInterface.LockMode.Closed
								Case 5
									LockModeSched.mode = OnityInterface.LockMode.Office
								Case 6
									LockModeSched.mode = OnityInterface.LockMode.Privacy
								Case 7
									LockModeSched.mode = OnityInterface.LockMode.FailSecure
							End Select
							LockModeSchedules.Add(LockModeSched)
							Log_Error_Events("PDA:  Auto Lock Schedule (" & CStr(Driver_ID) & "." & cnr & "." & CStr(Lock_ID) & ") mode " & CStr(Val("0" & PDA_Parts(6))) & " start at " & CStr(LockModeSched.startHours) & ":" & CStr(LockModeSched.startMinutes) & " " & CStr(LockModeSched.monday) & " " & CStr(LockModeSched.tuesday) & " " & CStr(LockModeSched.wedensday) & " " & CStr(LockModeSched.thursday) & " " & CStr(LockModeSched.friday) & " " & CStr(LockModeSched.saturday) & " " & CStr(LockModeSched.sunday) & " " & CStr(LockModeSched.holiday))
							' A separate item is built for the end of the window. It carries the
							' same weekday and holiday flags as the start item.
							LockModeSched = New OnityInterface.OnityAutomaticLockMode
							LockModeSched.startMinutes = Byte.Parse(Right(Lock_Mode_B, 2))
							LockModeSched.startHours = Byte.Parse(Left(Lock_Mode_B, 2))

							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.monday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("monday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.tuesday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("tuesday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.wedensday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("wednesday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.thursday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("thursday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.friday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("friday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.saturday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("saturday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.sunday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("sunday").Value))
							'UPGRADE_WARNING: Couldn't resolve default property of object Auto_Lock_Sched_RS.Fields().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
							LockModeSched.holiday = BitBool(Val("0" & Auto_Lock_Sched_RS.Fields("holiday").Value))
							' The end item takes its mode from field 5, so field 6 is the mode at
							' the start of the window and field 5 is the mode at the end.
							Select Case Val("0" & PDA_Parts(5))
								Case 1
									LockModeSched.mode = OnityInterface.LockMode.InOut
								Case 2
									LockModeSched.mode = OnityInterface.LockMode.Egress
								Case 3
									LockModeSched.mode = OnityInterface.LockMode.Access
								Case 4
									LockModeSched.mode = OnityInterface.LockMode.Closed
								Case 5
									LockModeSched.mode = OnityInterface.LockMode.Office
								Case 6
									LockModeSched.mode = OnityInterface.LockMode.Privacy
								Case 7
									LockModeSched.mode = OnityInterface.LockMode.FailSecure

							End Select
							LockModeSchedules.Add(LockModeSched)
							Log_Error_Events("PDA:  Auto Lock Schedule (" & CStr(Driver_ID) & "." & cnr & "." & CStr(Lock_ID) & ") mode " & CStr(Val("0" & PDA_Parts(5))) & " start at " & CStr(LockModeSched.startHours) & ":" & CStr(LockModeSched.startMinutes) & " " & CStr(LockModeSched.monday) & " " & CStr(LockModeSched.tuesday) & " " & CStr(LockModeSched.wedensday) & " " & CStr(LockModeSched.thursday) & " " & CStr(LockModeSched.friday) & " " & CStr(LockModeSched.saturday) & " " & CStr(LockModeSched.sunday) & " " & CStr(LockModeSched.holiday))
						End If
					End If
					' The recordset has to be closed before the next interval reopens it, because
					' ADODB raises an error when Open is called on an open recordset.
					.Close()
				Next NextTimeschedule
			End With
		Next Auto_Lock_Index
		' Sort uses the default comparer for OnityAutomaticLockMode. It throws
		' InvalidOperationException if that type is not comparable.
		LockModeSchedules.Sort()
		Log_Error_Events("Auto Lock Schedule was sent to " & CStr(Driver_ID) & "." & cnr & "." & CStr(Lock_ID))
		Build_lockModeSchedules = LockModeSchedules
		' Only the local reference is cleared. The caller still gets the list.
		LockModeSchedules = Nothing
	End Function

End Module
