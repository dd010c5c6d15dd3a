' Builds holiday schedules and access lookups for the Axis side from the ADODB databases.
' Process_Holidays reads a region's time schedules and holiday dates from DB_Access. For each
' holiday kind it works out the parts of the day that no interval covers. It then sends every
' resulting subtractive schedule for one controller to the AxisManager in a single call. ACL_Check
' finds the time schedule of an access level in DB_Hardware, first by reader address and then
' through ACRG group rows. Every query loop shares the global gbl_errnum, which is reset before
' each loop and checked on each row.
Imports ADODB
Partial Module AntipassbackControl

#Region "Axis"
    ''' <summary>
    ''' Returns True when the string starts with "0" or contains any letter a to f in either case.
    ''' The InStr results are joined with a bitwise Or, so any nonzero position counts. An empty
    ''' string or "123" gives False, while "1A" gives True.
    ''' </summary>
    Public Function RAW_Check(ByVal b As String) As Boolean
        RAW_Check = False
        If Left(b, 1) = "0" Then 'just check to see if it is set to 0 which means enabled.
            RAW_Check = True : Exit Function
        Else
            If InStr(LCase(b), "a") Or InStr(LCase(b), "b") Or InStr(LCase(b), "c") Or InStr(LCase(b), "d") Or InStr(LCase(b), "e") Or InStr(LCase(b), "f") Then
                RAW_Check = True : Exit Function
            End If
        End If
    End Function
    ''' <summary>
    ''' For time slots 1 to 100 and holiday kinds 1 to 8, turns each slot's intervals into the gaps
    ''' between them and places those gaps on every day of each matching holiday. buff is only
    ''' checked for having at least nine elements. The region comes from Region_Return on Driver_ID
    ''' and cnr. The finished list is sent once, after all slots.
    ''' </summary>
    Public Sub Process_Holidays(ByVal buff() As String, cnr As String)
        ' Runtime errors are reported through show_err. Error 91 ends the sub before anything is
        ' sent, and any other error resumes at the next statement.
        On Error GoTo Out_of_range
        Dim axisSchedule As New List(Of AxisInterface.AxisSubtractiveSchedule)
        Dim sched As New AxisInterface.AxisSubtractiveSchedule
        If UBound(buff) < 8 Then Exit Sub
        Dim First_Time As Boolean = True
        Dim passes As Integer
        Dim vp As Integer
        Dim st As Integer
        Dim int1 As Integer
        Dim item2 As AxisInterface.AxisScheduleItem
        Dim reg As Integer = Region_Return(Driver_ID & "." & cnr)

        Dim uu As Integer
        Dim tw As Holidays_Type
        tw.TimeSlot = 0
        For tw.TimeSlot = 1 To 100
            Dim holidayDate As String
            Dim ff2, hh2, yh, cks2, ihol, vf, int2, strt, hdur, long1 As Integer
            Dim holidayTypeBits As String
            ' ok is set back to True on each slot pass, because a Dim with an initializer runs
            ' again on every iteration. It turns False when the slot has no row with a nonzero end
            ' time, and then no items are added for that slot.
            Dim ok As Boolean = True
            sched = New AxisInterface.AxisSubtractiveSchedule()
            sched.ScheduleID = tw.TimeSlot
            ihol = 0
            ' Kind n is bit n of the Holiday field, counted from the lowest bit.
            For tw.HolidayKind = 1 To 8
                st = 0
                ' Start_Time and End_Time are indexed by the row's interval number and cleared for
                ' each kind, so only this kind's intervals remain.
                ReDim tw.Start_Time(13)
                ReDim tw.End_Time(13)
                For int1 = 1 To 12
                    tw.Start_Time(int1) = 0
                    tw.End_Time(int1) = 0
                Next int1
                Dim rs3 As Recordset = New ADODB.Recordset
                rs3.ActiveConnection = DB_Access
                rs3.CursorType = CursorTypeEnum.adOpenForwardOnly
                rs3.LockType = LockTypeEnum.adLockOptimistic
                rs3.CursorLocation = CursorLocationEnum.adUseClient
                ' This query runs again for every kind, but its result only decides ok for the
                ' slot.
                rs3.Open(SystemUtilities.IS2_Lib.TSQL("select * from timeschedules where region_id = " & reg & " and [end_time] <> '0000' and TimeSchedule_ID = " & tw.TimeSlot))
                If rs3.EOF Then ok = False
                rs3.Close()
                rs3.Open(SystemUtilities.IS2_Lib.TSQL("select * from timeschedules where region_id = " & reg & " and [Holiday] > 0 and [end_time] <> '0000' and TimeSchedule_ID = " & tw.TimeSlot))
                gbl_errnum = 0
                Do Until rs3.EOF
                    If gbl_errnum > 0 Then Exit Do
                    ' holidayTypeBits is a String, so the number is stored as text. A positive
                    ' value sets ihol, which skips the whole-day fallback further down.
                    holidayTypeBits = Val("0" & rs3.Fields("holiday").Value)
                    If holidayTypeBits > 0 Then
                        ihol = 1
                    End If
                    ' Example: Holiday 5 gives "00000101". Position 9 - kind reads kind 1 at
                    ' position 8 and kind 3 at position 6, and both are set; kind 2 at position 7
                    ' is not.
                    holidayTypeBits = Right("00000000" & Dec2Bin(Val("0" & holidayTypeBits)), 8)
                    If Val("0" & Mid(holidayTypeBits, 9 - tw.HolidayKind, 1)) > 0 Then
                        ' st marks that this kind has at least one interval. Times are padded to
                        ' four HHMM digits, so 800 becomes "0800".
                        st = tw.HolidayKind
                        int2 = Val("0" & rs3.Fields("interval").Value)

                        tw.Start_Time(int2) = Right("0000" & rs3.Fields("begin_Time").Value, 4)
                        tw.End_Time(int2) = Right("0000" & rs3.Fields("end_time").Value, 4)
                    End If
                    rs3.MoveNext()
                Loop
                rs3.Close()
                ' Builds the gaps between this kind's intervals into sStart_Time and sEnd_Time,
                ' walking strt from 0000 toward 2359. The inner loop pushes strt to the end of any
                ' interval that contains it, and repeats until a full pass leaves it uncovered.
                ' The gap then ends at the smallest interval start after strt, or at 2359 if none
                ' follows.
                If st > 0 Then
                    ReDim tw.sStart_Time(13)
                    ReDim tw.sEnd_Time(13)
                    For int1 = 1 To 12
                        tw.sStart_Time(int1) = 0
                        tw.sEnd_Time(int1) = 0
                    Next int1
                    'the order of intervals does not have to be sequential.
                    vf = 0
                    uu = 1
                    strt = 0
                    yh = 0
                    cks2 = 0
                    passes = 0
                    vp = 0
                    ' Example: intervals 0800-1200 and 1300-1700 give gaps 0000-0800, 1200-1300
                    ' and 1700-2359. From strt 1300, one pass moves strt to 1700 and a second pass
                    ' finds it uncovered. No start lies after 1700, so yh stays 1700 and becomes
                    ' 2359.
                    Do
                        Dim open As Boolean = True
                        Do
                            For int2 = 1 To 12
                                ff2 = Val("0" & tw.Start_Time(int2))
                                hh2 = Val("0" & tw.End_Time(int2))
                                If int2 = 1 Then cks2 = ff2
                                If hh2 > ff2 Then
                                    If strt < ff2 Then
                                        If cks2 > ff2 Then cks2 = ff2
                                        open = True
                                    ElseIf strt < hh2 Then
                                        open = False
                                        strt = hh2
                                    Else
                                        open = True
                                    End If
                                End If
                            Next int2
                            ' open only keeps the result of the last valid interval in a pass, so
                            ' passes repeat until a pass ends True. vp counts passes across all
                            ' gaps of this kind and ends the loop after 5000.
                            If open = True Then Exit Do
                            vp = vp + 1
                            If vp > 5000 Then
                                vp = 0
                                Exit Do
                            End If
                        Loop
                        ' hh2 still holds End_Time(12) from the last pass, so yh starts at that
                        ' value or strt, whichever is larger. The scan below then lowers it to the
                        ' nearest start after strt.
                        If hh2 >= strt Then
                            yh = hh2
                        Else
                            yh = strt
                        End If
                        For int2 = 1 To 12
                            ff2 = Val("0" & tw.Start_Time(int2))
                            hh2 = Val("0" & tw.End_Time(int2))
                            If hh2 > ff2 And ff2 > strt Then
                                If yh = strt Then
                                    yh = ff2
                                ElseIf yh > ff2 Then
                                    yh = ff2
                                End If
                            End If
                        Next int2
                        ' yh still equal to strt means no interval starts later, so the last gap
                        ' runs to the end of the day.
                        If strt = yh And yh <= 2359 Then
                            yh = 2359
                        End If
                        tw.sStart_Time(uu) = strt
                        tw.sEnd_Time(uu) = yh
                        uu = uu + 1
                        ' The walk stops at 2359, after 100 gaps (vf) or after 5000 rounds
                        ' (passes).
                        If yh = 2359 Then Exit Do
                        strt = yh
                        vf = vf + 1
                        If vf > 100 Then Exit Do
                        passes = passes + 1
                        If passes > 5000 Then
                            passes = 0
                            Exit Do
                        End If
                    Loop
                    Dim rs4 As Recordset = New ADODB.Recordset
                    rs4.ActiveConnection = DB_Access
                    rs4.CursorType = CursorTypeEnum.adOpenForwardOnly
                    rs4.LockType = LockTypeEnum.adLockOptimistic
                    rs4.CursorLocation = CursorLocationEnum.adUseClient
                    ' Every holiday in the region whose Holiday_Type has this kind's bit set
                    ' receives this kind's gaps on each of its days.
                    rs4.Open(SystemUtilities.IS2_Lib.TSQL("select * from holidays where region_id = " & reg & " and Holiday_Type > 0 order by Holiday_id"))
                    gbl_errnum = 0
                    Do Until rs4.EOF
                        If gbl_errnum > 0 Then Exit Do
                        holidayTypeBits = Right("00000000" & Dec2Bin(Val("0" & rs4.Fields("holiday_type").Value)), 8)
                        If Val("0" & Mid(holidayTypeBits, 9 - tw.HolidayKind, 1)) > 0 Then
                            tw.duration = Val("0" & rs4.Fields("holiday_duration").Value)
                            ' duration counts extra days, and an empty one reads as 0. A duration
                            ' of 0 adds only holiday_date, and 2 adds that day and the two after it.
                            For long1 = 0 To tw.duration
                                holidayDate = DateAdd("d", long1, "" & rs4.Fields("holiday_date").Value)
                                ' The date is reformatted to yyyy/MM/dd and split by position into
                                ' year, month and day for DateTime.
                                holidayDate = Format$(DateTime.Parse(holidayDate), "yyyy/MM/dd")
                                tw.year = Val("0" & Left(holidayDate, 4))
                                tw.month = Val("0" & Mid(holidayDate, 6, 2))
                                tw.day = Val("0" & Right(holidayDate, 2))
                                ' uu is reused here as the gap index. A gap counts only when its
                                ' end is positive and later than its start.
                                For uu = 1 To 12
                                    If tw.sEnd_Time(uu) > 0 And tw.sEnd_Time(uu) > tw.sStart_Time(uu) Then
                                        item2 = New AxisInterface.AxisScheduleItem()
                                        ' An HHMM number is padded to four digits and split, so
                                        ' 1200 gives hour 12, minute 0, and 0 gives 00:00.
                                        int1 = Val("0" & Left(Right("0000" & tw.sStart_Time(uu), 4), 2))
                                        hdur = Val("0" & Right(Right("0000" & tw.sStart_Time(uu), 4), 2))
                                        ' Items are built only when the slot has schedule rows;
                                        ' otherwise the holiday is read but nothing is added.
                                        If ok Then
                                            item2.Start = New DateTime(tw.year, tw.month, tw.day, int1, hdur, 0)

                                            int1 = Val("0" & Left(Right("0000" & tw.sEnd_Time(uu), 4), 2))
                                            hdur = Val("0" & Right(Right("0000" & tw.sEnd_Time(uu), 4), 2))
                                            item2.Stop = New DateTime(tw.year, tw.month, tw.day, int1, hdur, 0)
                                            sched.ScheduleItem.Add(item2)
                                            Add_List("Holiday Added for TS " & tw.TimeSlot & " interval " & uu & ":  " & tw.month & "/" & tw.day & "/" & tw.year & "  " & tw.sStart_Time(uu) & " to " & tw.sEnd_Time(uu))
                                        End If
                                    End If
                                Next uu
                            Next long1
                        End If
                        rs4.MoveNext()
                    Loop
                    rs4.Close()
                End If
            Next tw.HolidayKind
            ' When no row of this slot flagged any holiday kind, each day of every holiday in the
            ' region is blocked for the whole day, 00:00 to 23:59. This still happens only when ok
            ' is True.
            If ihol = 0 Then
                Dim rs4 As Recordset = New ADODB.Recordset
                rs4.ActiveConnection = DB_Access
                rs4.CursorType = CursorTypeEnum.adOpenForwardOnly
                rs4.LockType = LockTypeEnum.adLockOptimistic
                rs4.CursorLocation = CursorLocationEnum.adUseClient
                rs4.Open(SystemUtilities.IS2_Lib.TSQL("select * from holidays where region_id = " & reg & " and Holiday_Type > 0 order by Holiday_id"))
                gbl_errnum = 0
                Do Until rs4.EOF
                    If gbl_errnum > 0 Then Exit Do
                    tw.duration = Val("0" & rs4.Fields("holiday_duration").Value)
                    For long1 = 0 To tw.duration
                        holidayDate = DateAdd("d", long1, "" & rs4.Fields("holiday_date").Value)
                        holidayDate = Format$(DateTime.Parse(holidayDate), "yyyy/MM/dd")
                        tw.year = Val("0" & Left(holidayDate, 4))
                        tw.month = Val("0" & Mid(holidayDate, 6, 2))
                        tw.day = Val("0" & Right(holidayDate, 2))
                        If ok Then
                            item2 = New AxisInterface.AxisScheduleItem()
                            item2.Start = New DateTime(tw.year, tw.month, tw.day, 0, 0, 0)
                            item2.Stop = New DateTime(tw.year, tw.month, tw.day, 23, 59, 0)
                            sched.ScheduleItem.Add(item2)
                            Add_List("Holiday Added for TS " & tw.TimeSlot & "   " & tw.month & "/" & tw.day & "/" & tw.year & "  0 to 23:59")
                        End If
                    Next long1
                    rs4.MoveNext()
                Loop
                rs4.Close()
            End If
            ' Slots without items are left out of the list sent to the controller.
            If sched.ScheduleItem.Count > 0 Then
                axisSchedule.Add(sched)
            End If

        Next tw.TimeSlot
        AxisInterface.AxisManager.Instance.AddOrModifySubtractiveSchedule(cnr, axisSchedule)
        ' First_Time is never changed, so this message is logged after every send.
        If First_Time Then
            Add_List("Holidays sent to " & Driver_ID & "." & cnr)
        End If
        Exit Sub
Out_of_range:
        show_err(Err.Description)
        If Err.Number = 91 Then Exit Sub
        Resume Next
    End Sub
    ''' <summary>
    ''' Maps an index from 0 to 57 to a Windows time zone ID string. Any other index returns an
    ''' empty string.
    ''' </summary>
    Public Function Axis_TZ(j As Integer) As String
        Dim zz As String = ""
        Select Case j
            Case 0
                zz = "UTC-11"
            Case 1
                zz = "Hawaiian Standard Time"
            Case 2
                zz = "Alaskan Standard Time"
            Case 3
                zz = "Pacific Standard Time"
            Case 4
                zz = "Mountain Standard Time"
            Case 5
                zz = "Central Standard Time"
            Case 6
                zz = "Central Standard Time (Mexico)"
            Case 7
                zz = "SA Pacific Standard Time"
            Case 8
                zz = "Eastern Standard Time"
            Case 9
                zz = "Venezuela Standard Time"
            Case 10
                zz = "Paraguay Standard Time"
            Case 11
                zz = "Pacific SA Standard Time"
            Case 12
                zz = "Atlantic Standard Time"
            Case 13
                zz = "SA Western Standard Time"
            Case 14
                zz = "Newfoundland Standard Time"
            Case 15
                zz = "E. South America Standard Time"
            Case 16
                zz = "UTC-02"
            Case 17
                zz = "Azores Standard Time"
            Case 18
                zz = "Cape Verde Standard Time"
            Case 19
                zz = "GMT Standard Time"
            Case 20
                zz = "W. Europe Standard Time"
            Case 21
                zz = "Central European Standard Time"
            Case 22
                zz = "GTB Standard Time"
            Case 23
                zz = "Turkey Standard Time"
            Case 24
                zz = "FLE Standard Time"
            Case 25
                zz = "Egypt Standard Time"
            Case 26
                zz = "Israel Standard Time"
            Case 27
                zz = "South Africa Standard Time"
            Case 28
                zz = "Middle East Standard Time"
            Case 29
                zz = "Syria Standard Time"
            Case 30
                zz = "Russian Standard Time"
            Case 31
                zz = "Arab Standard Time"
            Case 32
                zz = "Arabic Standard Time"
            Case 33
                zz = "Iran Standard Time"
            Case 34
                zz = "Arabian Standard Time"
            Case 35
                zz = "Afghanistan Standard Time"
            Case 36
                zz = "Pakistan Standard Time"
            Case 37
                zz = "West Asia Standard Time"
            Case 38
                zz = "India Standard Time"
            Case 39
                zz = "Nepal Standard Time"
            Case 40
                zz = "N. Central Asia Standard Time"
            Case 41
                zz = "Myanmar Standard Time"
            Case 42
                zz = "SE Asia Standard Time"
            Case 43
                zz = "China Standard Time"
            Case 44
                zz = "W. Australia Standard Time"
            Case 45
                zz = "Tokyo Standard Time"
            Case 46
                zz = "Korea Standard Time"
            Case 47
                zz = "AUS Central Standard Time"
            Case 48
                zz = "Cen. Australia Standard Time"
            Case 49
                zz = "AUS Eastern Standard Time"
            Case 50
                zz = "Central Pacific Standard Time"
            Case 51
                zz = "New Zealand Standard Time"
            Case 52
                zz = "Fiji Standard Time"
            Case 53
                zz = "Russia Time Zone 11"
            Case 54
                zz = "UTC+12"
            Case 55
                zz = "Samoa Standard Time"
            Case 56
                zz = "Tonga Standard Time"
            Case 57
                zz = "US Mountain Standard Time"
        End Select
        Axis_TZ = zz
    End Function
    ''' <summary>
    ''' Returns the time schedule number for access level al in region Regs at reader address adr,
    ''' or 0 when none is found. A direct ACL row for the address wins. Otherwise the first ACL row
    ''' whose ACRG group holds the address gives the answer. Each path logs its own tag with the
    ''' result.
    ''' </summary>
    Public Function ACL_Check(ByVal Regs As Short, ByVal al As Short, ByVal adr As String) As Byte
        Dim ksn As Short
        On Error GoTo Out_of_range
        ACL_Check = 0
        Dim rs3 As Recordset = New ADODB.Recordset
        rs3.ActiveConnection = DB_Hardware
        rs3.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs3.LockType = LockTypeEnum.adLockOptimistic
        rs3.CursorLocation = CursorLocationEnum.adUseClient
        ' Single quotes in the address are doubled so it stays one SQL string literal. al and Regs
        ' are numbers and are inserted as they are.
        rs3.Open(SystemUtilities.IS2_Lib.TSQL("select acl_id,device_address,time_schedule,region_id from ACL where ACL_ID = " & al & " and device_address = '" & Replace(adr, "'", "''") & "' and region_id = " & Regs))
        gbl_errnum = 0
        If rs3.EOF Then
            rs3.Close()
            ' Fallback path: every row of this access level in the region, checked through its
            ' ACRG_ID.
            rs3.Open(SystemUtilities.IS2_Lib.TSQL("select acl_id,acrg_id,time_schedule from ACL where ACL_ID = " & al & " and region_id = " & Regs))
            gbl_errnum = 0
            Do Until rs3.EOF
                If gbl_errnum > 0 Then Exit Do
                ' ACRG_ID is read as text and converted to Short. A value of 0 or an empty field
                ' skips the row.
                Dim acrgId As Short = "" & Val("0" & rs3.Fields("ACRG_ID").Value)
                If Val(acrgId) > 0 Then
                    Dim rs4 As Recordset = New ADODB.Recordset
                    rs4.ActiveConnection = DB_Hardware
                    rs4.CursorType = CursorTypeEnum.adOpenForwardOnly
                    rs4.LockType = LockTypeEnum.adLockOptimistic
                    rs4.CursorLocation = CursorLocationEnum.adUseClient
                    rs4.Open(SystemUtilities.IS2_Lib.TSQL("select * from ACRG where ACRG_ID = " & Val(acrgId) & " and device_address = '" & Replace(adr, "'", "''") & "'"))
                    gbl_errnum = 0
                    If Not rs4.EOF Then
                        ' When db_err_proc reports a database error, both recordsets are closed
                        ' and 0 is returned.
                        If db_err_proc() Then
                            rs3.Close()
                            rs4.Close()
                            Exit Function
                        End If
                        ' time_schedule goes through Short to Byte, so a value above 255 raises an
                        ' error. The handler logs it, and Resume Next continues with the result
                        ' still 0.
                        ksn = CShort(Val("0" & rs3.Fields("time_schedule").Value))
                        ACL_Check = CByte(ksn)
                        rs3.Close()
                        rs4.Close()
                        Add_List("ACL_Check2:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ksn & ")")
                        Exit Function
                    End If
                    rs4.Close()
                End If
                rs3.MoveNext()
            Loop
            rs3.Close()
            ' Reaching this line means no group matched, so the result stays 0 and ksn logs as 0.
            Add_List("ACL_Check3:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ksn & ")")
        Else
            ' Direct match: the first row's time_schedule is the result, unless db_err_proc
            ' reports an error, which returns 0.
            If db_err_proc() Then Exit Function
            ksn = CShort(Val("0" & rs3.Fields("time_schedule").Value))
            ACL_Check = CByte(ksn)
            rs3.Close()
            Add_List("ACL_Check1:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ksn)
        End If
        Exit Function
Out_of_range:
        ' Error 91 returns the current result. Any other error resumes at the next statement.
        show_err(Err.Description)
        If Err.Number = 91 Then Exit Function
        Resume Next
    End Function
#End Region

End Module
