' Runs the driver's polling service for up to 512 controllers. Main_Process loops until shutdown,
' counting online controllers and doors, keeping each controller's clock, queuing commands,
' pinging every ten seconds and calling TS_String for online controllers.
' Write_TimeSchedule_DataFile writes the per-controller TimeSchedulesNNN.txt file that TS_String
' later reads back as "start-end" ranges. Create_Thread starts queue work on the thread pool, and
' FinishWorkProcessQ clears the controller's ProcessingCommand flag when delegate-based work ends.
' The Controller array is shared between threads, so status fields are written under
' lockStatusUpdate.
Imports System.Threading
Imports System.Configuration
Imports ADODB
Imports System.IO

Partial Module m_cnr


    ''' <summary>
    ''' Rebuilds one controller's time schedule file from scratch. Each buf entry from index 1 is a
    ''' comma row. Field 0 names the section "Time_Schedule &lt;id&gt;", and field n is written
    ''' under header column n, so fields 1-3 are Sunday's three ranges and fields 22-30 are the
    ''' three holiday types.
    ''' </summary>
    Public Sub Write_TimeSchedule_DataFile(ByVal ca As Integer, ByVal buf() As String)


        '***************************************************************************************
        Dim temp() As String
        Dim i As Integer
        Dim hh As String = ""
        Dim mm As String = ""
        Dim tmp As String
        Dim Columns() As String
        Dim tmp_TimeSchedule_Header As String = "TimezoneId" & vbTab & "SunTime1" & vbTab & "SunTime2" & vbTab & "SunTime3" & _
                    vbTab & "MonTime1" & vbTab & "MonTime2" & vbTab & "MonTime3" & _
                    vbTab & "TueTime1" & vbTab & "TueTime2" & vbTab & "TueTime3" & _
                    vbTab & "WedTime1" & vbTab & "WedTime2" & vbTab & "WedTime3" & _
                    vbTab & "ThuTime1" & vbTab & "ThuTime2" & vbTab & "ThuTime3" & _
                    vbTab & "FriTime1" & vbTab & "FriTime2" & vbTab & "FriTime3" & _
                    vbTab & "SatTime1" & vbTab & "SatTime2" & vbTab & "SatTime3" & _
                    vbTab & "Hol1Time1" & vbTab & "Hol1Time2" & vbTab & "Hol1Time3" & _
                    vbTab & "Hol2Time1" & vbTab & "Hol2Time2" & vbTab & "Hol2Time3" & _
                    vbTab & "Hol3Time1" & vbTab & "Hol3Time2" & vbTab & "Hol3Time3"

        Columns = Split(tmp_TimeSchedule_Header, vbTab)
        'kill the controller's time schedule file and rewrite it
        tmp = Dir$(RemotePath & "\Drivers\" & CStr(Driver_ID) & "\Data\TimeSchedules" & Microsoft.VisualBasic.Right$("000" & ca, 3) & ".txt")
        If tmp <> "" Then
            Kill(RemotePath & "\Drivers\" & CStr(Driver_ID) & "\Data\TimeSchedules" & Microsoft.VisualBasic.Right$("000" & ca, 3) & ".txt")
        End If
        ' Index 0 of buf is never written.
        For i = 1 To UBound(buf)          'each time schedule 1-100
            temp = Split(buf(i), ",")
            If UBound(temp) > 8 Then      'date_sch/Sun/Mon/Tue/Wed/Thu/Fri/Sat==8
                For n = 1 To UBound(temp)
                    ' Padding to eight characters and keeping the right eight zero-fills short
                    ' results. The left four hex digits become the first number and the right four
                    ' the second, so "032006A4" gives 800 and 1700, written as "800-1700".
                    hh = Microsoft.VisualBasic.Right$("00000000" & Bin2Hex(Dec2Bin(temp(n))), 8)
                    mm = CStr(Hex2Dec(Microsoft.VisualBasic.Right$(hh, 4)))
                    hh = CStr(Hex2Dec(Microsoft.VisualBasic.Left$(hh, 4)))
                    ' Empty slots ("0-0") are not written, so TS_String finds no "-" for them and
                    ' leaves that schedule off.
                    If hh & "-" & mm <> "0-0" Then
                        Write_Info("Time_Schedule " & temp(0), Columns(n), hh & "-" & mm, "\Data\TimeSchedules" & Microsoft.VisualBasic.Right$("000" & ca, 3) & ".txt")
                    End If
                Next
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Dispatches queue processing for one controller, using a fresh ProcessQClass each time. Work
    ''' starts only when hAdr holds a non-zero handle. Otherwise Retry is counted, and the fourth
    ''' miss in a row (Retry reaching 4) resets the count and takes the controller offline.
    ''' </summary>
    Public Sub Create_Thread(ByVal cnr As UInt32)
        Dim s As New ProcessQClass
        s.ca = cnr

        Try
            If IntPtr.Zero <> hAdr(s.ca) Then
                Task.Factory.StartNew(New Action(AddressOf s.ProcessQ), CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default)
            Else
                SyncLock lockStatusUpdate
                    Controller(s.ca).ErrorFlag = False
                    Controller(s.ca).Retry += 1
                End SyncLock

                If Controller(s.ca).Retry >= 4 Then
                    SyncLock lockStatusUpdate
                        Controller(s.ca).Retry = 0
                    End SyncLock
                    Go_Offline(s.ca)
                End If
            End If
        Catch ex As Exception
            SyncLock Controller(s.ca).ProcessingCommandLockObject
                Controller(s.ca).ProcessingCommand = False
            End SyncLock
        End Try

    End Sub
    ''' <summary>
    ''' Async callback for a ProcessQDelegate begun with BeginInvoke. EndInvoke returns the
    ''' controller index, and the Finally block releases that controller's ProcessingCommand flag
    ''' even when the work threw.
    ''' </summary>
    Public Sub FinishWorkProcessQ(ByVal ar As IAsyncResult)
        ' Finish nested work -- completes thread lifetime
        Dim fDelegate As ProcessQDelegate
        Dim c As Integer
        Try
            ' Cast its AsyncState to type ProcessQDelegate
            fDelegate = CType(ar.AsyncState, ProcessQDelegate)

            ' Call EndInvoke on the delegate
            ' Store result in c
            c = fDelegate.EndInvoke(ar)

        Finally ' regardless of whether an exception was thrown
            ' Release object for new use
            SyncLock Controller(c).ProcessingCommandLockObject
                Controller(c).ProcessingCommand = False
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Runs ACP_Commands.exe hidden with the argument "driver.ca~IP~Output~str" and waits for it to
    ''' exit. Any error is ignored and the return value is not used.
    ''' </summary>
    Public Sub Shell_Outputs(ByVal ca As Integer, ByVal str As String)

        On Error Resume Next
        Dim retval As Integer

        retval = Shell(IS2_Lib.LocalPath & "\Drivers\ACP_Commands.exe " & CStr(Driver_ID) & "." & CStr(ca) & "~" & Controller(ca).IP & "~Output~" & str, AppWinStyle.Hide, True)

    End Sub
    ''' <summary>
    ''' Loads region descriptions into RegDesc, indexed by region_id.
    ''' </summary>
    Sub Refresh_RegDesc()

        On Error GoTo failed
        Dim RS As New Recordset

        ' The "0" prefix turns a missing setting into 0, which then falls back to 20 regions.
        Max_Regions = Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Max_Regions"))
        If Max_Regions = 0 Then Max_Regions = 20
        ReDim RegDesc(Max_Regions + 1)

        ' ADO constants: forward-only cursor (0), optimistic locking (3), client-side cursor (3).
        RS.ActiveConnection = DB_Hardware
        RS.CursorType = 0
        RS.LockType = 3
        RS.CursorLocation = 3
        RS.Open(IS2_Lib.TSQL("select region_id,description from region_descriptions order by region_id"))

        gbl_errnum = 0
        Do While Not RS.EOF
            If db_err_proc() Then RS.Close() : Exit Sub
            Dim idx As Integer = CInt(RS.Fields("region_id").Value)
            ' Rows come in ascending region_id order, so the first id above Max_Regions means
            ' every later id is too large and the loop stops.
            If idx <= Max_Regions Then RegDesc(idx) = RS.Fields("description").Value Else Exit Do
            RS.MoveNext()
        Loop
        RS.Close()
        Exit Sub
' Any error is shown and execution resumes at the next statement, so the loop carries on.
failed:
        show_err(Err.Description)
        Resume Next

    End Sub
    ''' <summary>
    ''' Main service loop. Each pass updates counters, visits every controller slot, checks the door
    ''' licence and optionally sleeps Speed_Delay milliseconds.
    ''' </summary>
    Public Sub Main_Process()
        Dim ca As UInt32
        Dim dt As DateTime

        On Error Resume Next

        Dim command_count As Integer = 0

        _commandTCB = New TimerCallback(AddressOf CommandTimerFunction)
        ' The command timer runs CommandTimerFunction on its own schedule, independent of this
        ' loop.
        _commandTimer = New System.Threading.Timer(_commandTCB, Nothing, TIMER_START_DELAY, COMMAND_CHECK_INTERVAL)

        ' Runs only when the loop starts at second 0, not on later passes.
        If Now.Second = 0 Then Refresh_Server_IP()

        Do Until Shutdown_Flag = True

            ' TimerCount cycles 1..8 then 0, a nine-pass cycle. The even values 2, 4, 6, 8 and 0
            ' process files, database commands and the driver screen on five of the nine passes.
            ' The values 8 and 6 occur once per cycle.
            TimerCount += 1
            If TimerCount > 8 Then TimerCount = 0
            If (TimerCount Mod 2 = 0) Then Process_Files() : Process_Evt_Files()
            If (TimerCount Mod 2 = 0) Then Call Exec_dbCMDs()
            If (TimerCount Mod 2 = 0) Then Call Scrn_Driver(Driver_ID)

            ' Process_Online_Flag stays true while the counts below are rebuilt from zero during
            ' this pass.
            SyncLock lockStatusUpdate
                Process_Online_Flag = True
                Online_Count = 0
                DoorCount = 0
            End SyncLock

            For ca = 0 To 511     'each controller in use / else skipped
                Dim IsReady As Boolean = True
                If Controller(ca).Status = 1 Then
                    SyncLock lockStatusUpdate
                        Online_Count += 1
                        DoorCount += Controller(ca).LockCount
                    End SyncLock

                    ' In middleware mode the controller time is the computer clock plus OffsetDT
                    ' seconds.
                    If Middleware_Flag = 1 Then
                        SyncLock lockStatusUpdate
                            Controller(ca).DateTime = Format(Date.Parse(DateAdd("s", Controller(ca).OffsetDT, Now)), "yyyy-MM-dd HH:mm:ss") 'add/sub offsetDT first before mid night check
                        End SyncLock
                    End If
                    ' A DateTime containing "---" means the controller time is unknown, so
                    ' midnight handling is skipped.
                    If InStr(Controller(ca).DateTime, "---") <> 0 Then IsReady = False Else IsReady = True
                    If IsReady Then
                        dt = Date.Parse(DateAdd("s", 1, Controller(ca).DateTime))   'tmp time = +1 sec
                        ' The Midnight flag is armed in any hour other than 2. It is consumed once
                        ' the one-second-ahead time reaches 02:01 or later, which queues a single
                        ' daily time sync. For example, at 01:59:59 the flag is true, nothing
                        ' happens during 02:00, and at 02:01 Set_Param is queued and the flag is
                        ' cleared.
                        Select Case dt.Hour
                            Case 2 'bypass daylight savings +1 hour
                                If dt.Minute > 0 And Controller(ca).Midnight = True Then 'reset on first min past 2am
                                    SyncLock lockStatusUpdate
                                        Controller(ca).DateTime = Format(Date.Parse(DateAdd("s", 1, Controller(ca).DateTime)), "yyyy-MM-dd HH:mm:ss") 'controller time
                                        Controller(ca).Midnight = False
                                        Controller(ca).Retry = 0      'Reset some parameters
                                    End SyncLock

                                    Add_Q(CInt(ca), "Set_Param", "DateTime=1")  'update controller to sync time changes
                                End If
                            Case Else
                                If Controller(ca).Midnight = False Then 'set midnight flag
                                    SyncLock lockStatusUpdate
                                        Controller(ca).Midnight = True
                                        Controller(ca).DateTime = Format(Date.Parse(DateAdd("s", 1, Controller(ca).DateTime)), "yyyy-MM-dd HH:mm:ss") 'controller time
                                    End SyncLock

                                End If
                        End Select

                    End If

                    ' Once per nine-pass cycle, cards_loaded is written only when Num_Users
                    ' differs from dbCardy, the last value written.
                    If Controller(ca).pHistory = False Then
                        If TimerCount = 8 Then
                            If Controller(ca).Num_Users <> Controller(ca).dbCardy Then
                                Controller(ca).dbCardy = Controller(ca).Num_Users
                                DB_Hardware.Execute(IS2_Lib.TSQL("update controllers set [cards_loaded] = " & Controller(ca).Num_Users &
                                    " where address = '" & CStr(Driver_ID) & "." & CStr(ca) & "'"))
                            End If
                            Check_Q(CInt(ca))   '*** Limit Q size -- do not que if items are already in Q

                            ' RTLog is only queued when the command buffer is empty, events are
                            ' enabled and middleware is off. This keeps the queue from growing on
                            ' every cycle.
                            If Controller(ca).QUE = False And No_Events = 0 Then
                                If Middleware_Flag = 0 Then
                                    ' Update transaction logs to/from central database (no event proc yet)
                                    Add_Q(CInt(ca), "RTLog", "")    ' await results before deleting original
                                End If
                            End If
                        End If
                    End If

                    ' Called every pass, but TS_String only acts once per clock minute.
                    TS_String(CInt(ca))     ' run a check on Time Schedules vs bits in current second

                    Scrn_Controller(ca)     ' update screens with faster response online or offline

                Else

                    ' Offline controllers with Polly = 3 are re-initialised at most once every 360
                    ' seconds, measured from Off_Time stored as an OLE date.
                    If TimerCount = 6 Then 'offline controllers checked less often

                        If Controller(ca).Polly = 3 Then
                            If Math.Abs(DateDiff("s", Date.FromOADate(Controller(ca).Off_Time), Now)) > 360 Then 'Old IS-2000 use MIN 0-60
                                SyncLock lockStatusUpdate
                                    Controller(ca).Off_Time = Now.ToOADate()
                                End SyncLock
                                Call i_Init(CStr(Driver_ID) & "." & ca)
                            End If
                        End If

                    End If

                End If

                ' True on seconds 0, 10, 20, 30, 40 and 50. A pass that finishes within the same
                ' second can ping again.
                If Microsoft.VisualBasic.Right$("0" & Now.Second, 1) = "0" Then
                    If Controller(ca).Status = 1 Then
                        If My.Computer.Network.Ping(Controller(ca).IP) Then
                            ' One failed ping only counts. A second consecutive failure (PingCount
                            ' > 1) takes the controller offline, and any success resets the count.
                            If Controller(ca).PingCount > 0 Then
                                SyncLock lockStatusUpdate
                                    Controller(ca).PingCount = 0 'If online Set back to 0
                                End SyncLock
                            End If

                            If NoTimeScheduleCMD = 0 Then    'Send new time schedule for 332A controllers
                                If Time_Restore = 1 Then     '(AccessPro runs under Computer Time)
                                    ' Queues a schedule resume for each door 1..LockCount.
                                    For doorNum As Integer = 1 To Controller(ca).LockCount
                                        Add_Q(CInt(ca), "Resume_DoorSchedule", doorNum & "")
                                    Next doorNum
                                End If
                            End If
                        Else
                            SyncLock lockStatusUpdate
                                Controller(ca).PingCount += 1
                            End SyncLock
                            If Controller(ca).PingCount > 1 Then
                                Go_Offline(ca)
                            End If
                        End If
                    End If
                End If
            Next ca

            SyncLock lockStatusUpdate
                Process_Online_Flag = False
            End SyncLock
            ' DoorCount is the sum of LockCount over online controllers in this pass. Exceeding
            ' the licensed reader count logs an event and shuts the service down.
            If DoorCount > Features.Readers Then    ' If doorCount > allowed
                Call I_logevent("", Driver_ID & "", "HS003", "", 103, "License Exceeded")
                Log_Error_Events("License Exceeded:  You've exceeded the maximum allowed doors for Demo Mode.  ACP Doors=" & Features.Readers & "  DoorCount=" & DoorCount)
                Shutdown()
            End If
            If Speed_Delay > 0 Then Thread.Sleep(Speed_Delay) 'next run cycle
        Loop

    End Sub
    ''' <summary>
    ''' Recomputes which of schedules 1-100 are active for a controller and calls Time_Control_Point
    ''' only for those whose state changed.
    ''' </summary>
    Public Sub TS_String(ByVal ca As Integer)
        On Error Resume Next

        'Check and Compare TimeSchedule (ON/OFF)
        Dim tmp_TS As String
        ' Runs once per minute of the computer clock, because LastMinute is updated before any
        ' work is done.
        If Controller(ca).LastMinute <> Val("0" & Format$(Now, "mm")) Then
            Dim TimeSchedCurrently As String
            Dim JulianDay As Integer
            Dim DayRef As Short
            Dim tmp_SetTime As String
            Dim tmp_Start As String
            Dim tmp_End As String
            Dim Hol_Index As Short
            Dim TokenPos As Short
            Dim tmp_Idx As Short
            Dim ST As String
            SyncLock lockStatusUpdate
                Controller(ca).LastMinute = CShort(Val("0" & Format$(Now, "mm")))
            End SyncLock

            ' Position n is '1' when schedule n matches any of the three ranges for the day.
            TimeSchedCurrently = Strings.StrDup(100, "0")
            ' The time may end in AM or PM or be in 24-hour form. "08:30:15 PM" becomes 830 + 1200 = 2030, and
            ' "08:30:15 AM" or "08:30:15" becomes "0830", in the same HHMM form as the schedule ranges.
            ST = Trim$(Microsoft.VisualBasic.Right$(Controller(ca).DateTime, 11)) 'current time
            '**********************************************************************************************************
            'PM to 24hr setting
            If Microsoft.VisualBasic.Right$(ST, 2) = "PM" Then
                ST = Left$(ST, 5)   'hh:mm
                ST = Replace$(ST, ":", "")
                ST = CStr(Val("0" & ST) + 1200)
            Else        'AM or 24hr
                If Microsoft.VisualBasic.Right$(ST, 2) <> "AM" Then ST = Microsoft.VisualBasic.Right$(ST, 8) 'hh:mm:ss
                ST = Left$(ST, 5)   'hh:mm
                ST = Replace$(ST, ":", "")
            End If
            '**********************************************************************************************************
            tmp_SetTime = Format(Controller(ca).DateTime, "yyyy-MM-dd")
            JulianDay = 0
            'Check if current day is a holiday***********************************************************************
            JulianDay = CInt(Val("0" & IS2_Lib.read_info(RemotePath & "\Drivers\" & CStr(Driver_ID) & "\Data\Holidays" & Microsoft.VisualBasic.Right$("000" & ca, 3) & ".txt", tmp_SetTime, "Type", False)))

            ' The three ranges are ORed, so a match in any of them turns the schedule on.
            For DayRef = 1 To 3 'time 1,2,3 of the day

                If JulianDay > 0 Then
                    tmp_SetTime = "Hol" & JulianDay & "Time" & DayRef 'use holiday time
                Else
                    tmp_SetTime = Format(Now, "ddd") & "Time" & DayRef 'normal time schedules
                End If

                For Hol_Index = 1 To 100 'time schedules
                    tmp_TS = IS2_Lib.read_info(RemotePath & "\Drivers\" & CStr(Driver_ID) & "\Data\TimeSchedules" & Microsoft.VisualBasic.Right$("000" & ca, 3) & ".txt", "Time_Schedule " & Hol_Index, tmp_SetTime, False)
                    ' With no "-" (slot never written) the schedule stays '0'.
                    TokenPos = CShort(InStr(tmp_TS, "-"))
                    If TokenPos <> 0 Then 'Last One no token yet
                        tmp_Start = Microsoft.VisualBasic.Left$(tmp_TS, CInt(TokenPos - 1))
                        tmp_End = Mid$(tmp_TS, TokenPos + 1)
                        ' The comparison is numeric and inclusive at both ends. Time "0830" gives
                        ' 830, which lies inside "800-1700".
                        If Val(ST) >= Val(tmp_Start) And Val(ST) <= Val(tmp_End) Then
                            Mid$(TimeSchedCurrently, Hol_Index, 1) = "1"
                        End If
                    End If
                Next Hol_Index

            Next DayRef

            ' The empty Case skips unchanged positions. Only differences from the stored string
            ' trigger a control point call with 1 (on) or 0 (off).
            For tmp_Idx = 1 To 100
                Select Case Microsoft.VisualBasic.Mid(Controller(ca).Time_Schedules, tmp_Idx, 1)
                    Case Microsoft.VisualBasic.Mid(TimeSchedCurrently, tmp_Idx, 1)  'Exit if same
                    Case Else
                        If Microsoft.VisualBasic.Mid(TimeSchedCurrently, tmp_Idx, 1) = "1" Then
                            Time_Control_Point(CInt(ca), tmp_Idx, 1)
                        Else
                            Time_Control_Point(CInt(ca), tmp_Idx, 0)
                        End If
                End Select
            Next
            ' Storing the new string makes the next minute's comparison relative to this one. It
            ' is then written to the controller's status file.
            SyncLock lockStatusUpdate
                Controller(ca).Time_Schedules = TimeSchedCurrently
            End SyncLock
            Call Write_Info("Status_Controllers", "Status_TimeSchedules", Controller(ca).Time_Schedules, "\Status\Controller" & Microsoft.VisualBasic.Right$("000" & ca, 3))
        End If
    End Sub
    ''' <summary>
    ''' Sets QUE to true only when the controller's CommandBuffer holds any item. Main_Process reads
    ''' QUE to decide whether to add RTLog.
    ''' </summary>
    Public Sub Check_Q(ByVal ca As Integer) 'used to prevent Q flooding of controller Que items
        SyncLock lockStatusUpdate
            Controller(ca).QUE = False 'only check for 1 pass
        End SyncLock

        If Controller(ca).CommandBuffer.Any Then
            SyncLock lockStatusUpdate
                Controller(ca).QUE = True
            End SyncLock

        End If

    End Sub
    ''' <summary>
    ''' Appends a line stamped with the current time to 23000.txt under RemotePath.
    ''' </summary>
    Public Sub Write_Text(ByVal msg As String)
        Dim dbFile As String
        dbFile = RemotePath & "\23000.txt"
        If Not File.Exists(dbFile) Then
            ' Dispose releases the handle from File.Create before the StreamWriter opens the same
            ' file in append mode.
            File.Create(dbFile).Dispose()
        End If
        Dim sw As StreamWriter = New StreamWriter(dbFile, True)
        sw.WriteLine(Now & "-  " & msg)
        sw.Close()

    End Sub
End Module
