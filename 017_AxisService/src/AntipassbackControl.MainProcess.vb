' Runs the driver's main loop and the controller housekeeping around it. At startup Main_Process
' queues leftover command files, watches the Commands folder, starts two one-shot timers, and then
' repeats Exec_dbCMDs and Process2 until Shutdown_Flag is set. Process2 checks the reader license,
' syncs controller clocks once a day and raises first-man-in open and close alarms. Trigger_Macro
' turns a trigger event into reader-mode changes or momentary unlocks, and Set_Reader_Mode
' reapplies default modes and door schedules. All of them share the Controller array, indexed by
' controller number, whose DoorVerify slots hold each reader's current mode code.
Imports ADODB
Imports System.IO
Imports System.Threading
Imports IS2000Common
Imports IS2000Common.Enums
Imports AxisInterface

Partial Module AntipassbackControl

    ''' <summary>
    ''' Runs the macro linked to an event at a source address. The matching triggers row gives a
    ''' macro_id, and each macros row for that id and controller, taken in id order, is executed as
    ''' a reader-mode change or a momentary unlock.
    ''' </summary>
    Public Sub Trigger_Macro(ByVal Evt As String, ByVal Adr As String)
        On Error GoTo Err_tm1
        Dim hax_addr() As String
        Dim Cid16 As String
        Dim Snum As UInt32
        Dim T_rs As Recordset
        Dim M_num As UInt32
        Dim St_time As UInt32
        Dim Doornum As UInt32
        Dim Snum2 As UInt32

        hax_addr = Split(Adr, ".")
        ' Adr needs at least three dot-separated parts; with fewer, nothing is looked up or sent.
        If UBound(hax_addr) > 1 Then
            Cid16 = hax_addr(0) & "." & hax_addr(1)         'This is how the driver will add to the status... controller address is now 000000000.00000000

            T_rs = New Recordset
            T_rs.ActiveConnection = DB_Hardware
            T_rs.CursorType = CursorTypeEnum.adOpenForwardOnly
            T_rs.LockType = LockTypeEnum.adLockOptimistic
            T_rs.CursorLocation = CursorLocationEnum.adUseClient
            ' The trigger must match both the full source address and the event id exactly; single
            ' quotes are doubled so they stay inside the SQL literals.
            T_rs.Open(IS2_Lib.TSQL("select * from triggers where source = '" & Replace(Adr, "'", "''") & "' and event_id = '" & Replace(Evt, "'", "''") & "'"))
            If Not T_rs.EOF Then
                St_time = CUInt(Val("0" & T_rs.Fields("time_schedule").Value))
                ' Val("0" & value) gives 0 for a null or empty macro_id, and 0 skips the macro
                ' query.
                M_num = CUInt(Val("0" & T_rs.Fields("macro_id").Value))
                T_rs.Close()
                If M_num > 0 Then
                    T_rs.Open(IS2_Lib.TSQL("select * from macros where macro_id = " & M_num & " and controller_address = '" & Replace(Cid16, "'", "''") & "' order by id"))
                    ' Reset here so that the loop stops early if gbl_errnum becomes nonzero while
                    ' rows are processed.
                    gbl_errnum = 0
                    Do Until T_rs.EOF
                        If gbl_errnum > 0 Then
                            Exit Do
                        End If
                        Snum = CUInt(Val("0" & T_rs.Fields("command").Value))
                        Adr = "" & T_rs.Fields("address").Value
                        Select Case Snum
                            Case 5 To 12, 39
                                ' Only the last character of the address is used as the door
                                ' number, which is then made zero-based: an address ending in "2"
                                ' gives reader index 1.
                                Doornum = CUInt(Val("0" & Right(Adr, 1)))
                                If Doornum > 0 Then
                                    Doornum = Doornum - 1
                                End If
                                ' From here Cid16 is only the second address segment, the numeric
                                ' controller number used by AxisManager and the Controller array.
                                Cid16 = hax_addr(1)
                                ' Commands 5 to 12 map to mode codes 1 to 8 and command 39 maps to
                                ' 35; for example, command 7 gives 3, Locked.
                                Snum2 = Snum - 4
                                Select Case Snum2
                                    Case 1
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.DisabledMode)
                                    Case 2
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.UnlockedMode)
                                    Case 3
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.LockedMode)
                                    Case 4
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.FacilityCodeMode)
                                    Case 5
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.CardOnlyMode)
                                    Case 6
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.PinOnlyMode)
                                    Case 7
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.CardAndPinMode)
                                    Case 8
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.CardOrPinMode)
                                    Case 35
                                        AxisManager.Instance.ChangeReaderMode(CUInt(Cid16), CUShort(Doornum), ISReaderMode.DisabledPlusMode)
                                        ' Stored as 9 so that DoorVerify and the published state
                                        ' use the same code as Default_Reader_Mode 9 in
                                        ' Set_Reader_Mode.
                                        Snum2 = 9
                                End Select
                                ' The recorded mode is what Set_Reader_Mode reapplies for reader 1
                                ' when DoorSetup is 3.
                                Controller(CInt(Cid16)).DoorVerify(Doornum + 1) = Snum2
                                IS2_Lib.Update_State(Snum2 & "|" & Controller(CInt(Cid16)).DateTime, Driver_ID & "." & Cid16 & ".0.R" & (Doornum + 1))
                            Case 24
                                ' Kept one-based here for the log text; the call below subtracts
                                ' one for the zero-based door index.
                                Doornum = CUInt(Val("0" & Right(Adr, 1)))
                                Cid16 = hax_addr(1)
                                Add_List("Mom Unlock to " & Driver_ID & "." & Cid16 & ".0.D" & Doornum)
                                AxisManager.Instance.MomentaryUnlockDoor(CUInt(Cid16), CUShort(Doornum - 1))
                        End Select
                        T_rs.MoveNext()
                    Loop
                    T_rs.Close()
                End If
            Else
                T_rs.Close()
            End If
        End If
        Exit Sub
Err_tm1:
        ' Any error skips only the failing statement and execution continues, so one bad macro row
        ' does not end the loop.
        Resume Next
    End Sub

    ''' <summary>
    ''' Entry point that starts the driver; an exception escaping Main_Process is logged and shuts
    ''' the driver down.
    ''' </summary>
    Public Sub main_ProcessRunner()

        Try
            ' Seeding with today's date means Process2 first runs Clock_Sync only after the date
            ' changes.
            _lastSyncTime = Format(Now, "ddd MMM dd, yyyy")
            Main_Process()
        Catch ex As Exception
            ' Log the error on startup
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Terse, "DRIVER FATAL ERROR")
            Logger.Instance.LogException(ISLoggingLevel.Terse, ex)
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Terse, "DRIVER FATAL ERROR")
            Shutdown()
        End Try


    End Sub
    ''' <summary>
    ''' Loads region descriptions into RegDesc, indexed directly by region_id.
    ''' </summary>
    Public Sub Refresh_RegDesc()
        On Error GoTo Err_RegDesc1
        Dim t_rs As Recordset
        Dim rn As Integer
        Max_Regions = CShort(Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Max_Regions")))
        ' Val returns 0 for an empty or non-numeric setting, so the default of 20 regions applies.
        If Max_Regions = 0 Then
            Max_Regions = 20
        End If
        ' Indices run from 0 to Max_Regions + 1, so any region_id from 0 to Max_Regions fits.
        ReDim RegDesc(Max_Regions + 1)

        t_rs = New Recordset
        t_rs.ActiveConnection = DB_Hardware
        t_rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        t_rs.LockType = LockTypeEnum.adLockOptimistic
        t_rs.CursorLocation = CursorLocationEnum.adUseClient

        t_rs.Open(IS2_Lib.TSQL("select region_id,description from region_descriptions order by region_id"))
        gbl_errnum = 0
        Do Until t_rs.EOF
            If db_err_proc() Then Exit Do
            rn = CInt(t_rs.Fields("region_id").Value)
            ' Rows come ordered by region_id, so the first id above Max_Regions means all later
            ' ones are too, and reading stops there.
            If rn <= Max_Regions Then
                RegDesc(rn) = t_rs.Fields("description").Value
                t_rs.MoveNext()
            Else
                Exit Do
            End If
        Loop
        t_rs.Close()
        Exit Sub

Err_RegDesc1:
        show_err(Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Starts command-file handling and then runs the polling loop until Shutdown_Flag is set.
    ''' </summary>
    Public Sub Main_Process()
        On Error GoTo Err_main1
        Dim r As UInt32 '' controller/reader addxfrom lock address
        Dim Second_Process_Interval As Integer = TIMER_START_DELAY ' one second interval for second level process
        Dim q As UInt32
        Dim pD(255) As DateTime

        ' Starting at 100 makes the first Process2 call reach 101 and run the license check at
        ' once.
        TimerCount = 100
        For q = 0 To 254
            pD(q) = Today
        Next

        If Now.Second = 0 Then
            Refresh_Server_IP()
        End If

        ' Populate the the file queue on startup
        ' This will only process anything left over on startup. Any new commands will be handled by the file system watcher
        PopulateFileQueue()

        ' Handle command files
        CommandWatcher.Path = LocalPath & "\Commands\"
        CommandWatcher.Path = CommandWatcher.Path.Replace("\", "/")   ' Mono's watcher raises nothing for a path with backslashes

        ' Watch for changes in LastWrite times
        CommandWatcher.NotifyFilter = IO.NotifyFilters.LastWrite

        ' Add event handler for file creation
        AddHandler CommandWatcher.Changed, AddressOf CommandCreated

        ' Begin watching for file system changes
        CommandWatcher.EnableRaisingEvents = True

        ' Using a timer to queue tasks on the thread pool
        _commandMessageQueueWatcherCallback = New TimerCallback(Sub() CommandFileMessageQueue())
        ' A period of -1 (Timeout.Infinite) makes each timer fire once after its delay.
        _commandMessageQueueWatcherTimer = New Timer(_commandMessageQueueWatcherCallback, Nothing, CMD_POLL_DELAY, -1)

        ' Using a timer to dispatch commands to drivers
        _fileCommandWatcherCallback = New TimerCallback(Sub() CommandFileDispatcher())
        _fileCommandWatcherTimer = New Timer(_fileCommandWatcherCallback, Nothing, CMD_DISPATCHER_DELAY, -1)

        'Main driver routine that processes all activity for all controllers/readers
        Do Until Shutdown_Flag
            ' Each pass runs queued database commands first, then the periodic checks, then sleeps
            ' for TIMER_START_DELAY.
            Exec_dbCMDs()

            Process2()

            Thread.Sleep(Second_Process_Interval)
        Loop

        Exit Sub
Err_main1:
        errName = "err_Main_Process"
        show_err("Main_Process:  (" & r & "):  " & Err.Description)
        ' Resume Next returns into the loop after an error, so the driver keeps running instead of
        ' leaving Main_Process.
        Resume Next
    End Sub

    ''' <summary>
    ''' Reapplies reader modes for both readers of controller cnr, records them in DoorVerify and
    ''' the state store, then sends door time schedules.
    ''' </summary>
    Public Sub Set_Reader_Mode(ByVal cnr As UInt32)
        On Error Resume Next
        Dim DrMd As UInt32
        Dim rr As UInt16
        Dim q As Int32
        Dim D_cnt As Int32
        Dim Md As String

        ' D_cnt limits schedule updates to door 1, or to doors 1 and 2 when DoorSetup is 2.
        If Controller(cnr).DoorSetup = 2 Then
            D_cnt = 2   'The controllers set to inputs
        Else
            D_cnt = 1
        End If

        q = 0
        Do       'one for readers, 2 for Controllers which is the default
            ' With DoorSetup 3, reader 0 gets back its stored DoorVerify mode rather than the
            ' device default.
            If Controller(cnr).DoorSetup = 3 And q = 0 Then
                Md = Controller(cnr).DoorVerify(q + 1)
                Select Case Md
                    Case 9
                        AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.DisabledPlusMode)
                        Add_List("Reader Mode Disabled+ for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Controller(cnr).VIPCount = 0
                    Case 7
                        AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.CardAndPinMode)
                        Add_List("Reader Mode Card and PIN for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                    ' Any stored code other than 9 or 7 falls back to Disabled+ and also clears
                    ' VIPCount.
                    Case Else
                        AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.DisabledPlusMode)
                        Add_List("Reader Mode Disabled for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Controller(cnr).VIPCount = 0
                End Select
            Else
                Select Case Controller(cnr).DoorSetup
                    ' DoorSetup 1 and 3 take both readers' default mode from door D1; other setups
                    ' read each door's own device.
                    Case 1, 3  ' Disabled - Controller is set to disaabled the door is set individually
                        DrMd = m_data.r_device("devices", Driver_ID & "." & cnr & ".0" & ".D" & 1, "Default_Reader_Mode")
                    Case Else
                        DrMd = m_data.r_device("devices", Driver_ID & "." & cnr & ".0" & ".D" & (q + 1), "Default_Reader_Mode")
                End Select


                ' A mode is sent only when first-man-in is off for the door. DoorSetup 3 never
                ' passes this test, so its reader 1 is left as is; with DoorSetup 1, both readers
                ' get D1's mode when FirstMan(1) is 0.
                If (Controller(cnr).DoorSetup = 1 And Controller(cnr).FirstMan(1) = 0) Or ((Controller(cnr).DoorSetup = 0 Or Controller(cnr).DoorSetup = 2) And Controller(cnr).FirstMan(q + 1) = 0) Then

                    Select Case DrMd
                        Case 1
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.DisabledMode)
                            Add_List("Reader Mode Disabled for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))

                        Case 2
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.UnlockedMode)
                            Add_List("Reader Mode Unlocked for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Case 3
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.LockedMode)
                            Add_List("Reader Mode Locked for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Case 4
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.FacilityCodeMode)
                            Add_List("Reader Mode Fac. Code for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Case 5
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.CardOnlyMode)
                            Add_List("Reader Mode Card Only for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Case 6
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.PinOnlyMode)
                            Add_List("Reader Mode PIN for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Case 7
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.CardAndPinMode)
                            Add_List("Reader Mode Card and PIN for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Case 8
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.CardOrPinMode)
                            Add_List("Reader Mode Card or PIN for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                        Case 9
                            AxisManager.Instance.ChangeReaderMode(cnr, CUShort(q), ISReaderMode.DisabledPlusMode)
                            Add_List("Reader Mode Disabled+ for " & Driver_ID & "." & cnr & ".0.D" & (q + 1))
                    End Select
                    ' Recorded even when DrMd is outside 1 to 9, in which case no mode command was
                    ' sent.
                    Controller(cnr).DoorVerify(q + 1) = DrMd
                    IS2_Lib.Update_State(DrMd & "|" & Controller(cnr).DateTime, Driver_ID & "." & cnr & ".0.R" & (q + 1))
                End If
            End If
            q = q + 1
            If q > 1 Then
                Exit Do
            End If
        Loop

        q = 0
        Do
            ' Reset on each pass because under On Error Resume Next a failed conversion on the
            ' next line leaves rr unchanged, so it becomes 0 instead of the previous door's
            ' schedule.
            rr = CUShort(0)
            rr = Val("0" & m_data.r_device("devices", Driver_ID & "." & cnr & ".0.D" & (q + 1), "Time_Schedule"))
            ' Door 2's schedule is sent only when DoorSetup is 2, and never while first-man-in is
            ' active for that door.
            If Controller(cnr).FirstMan(q + 1) = 0 And q + 1 <= D_cnt Then
                AxisManager.Instance.AddOrModifyDoorSchedule(cnr, CUShort(q), rr)
            End If
            q = q + 1
        Loop Until q > 1

    End Sub

    ''' <summary>
    ''' One pass of periodic work, called from the Main_Process loop.
    ''' </summary>
    Private Sub Process2()
        On Error GoTo Err_p2a
        Dim N As Int16
        Dim k As Int16
        Dim ctime As String
        Dim Write_Clock_Sync As Boolean


        ctime = ""


        Write_Clock_Sync = False
        Write_Out = True
        TimerCount = CShort(TimerCount + 1)
        ' True once every 101 passes. The reader count is checked against the licensed door count,
        ' and the driver shuts down if it is exceeded.
        If TimerCount > 100 Then
            ReaderCount = CShort(DoorCount())
            If ReaderCount > Features.Doors Then
                ctime = Driver_ID & ""
                I_logevent("", ctime, "HS003", "", 103, "License Exceeded")
                Add_List("License Exceeded:  You've exceeded the maximum allowed sub-controllers for this license.  Reader License=" & Features.Doors & "  ReaderCount=" & ReaderCount)
                Shutdown()
            End If
            TimerCount = 0
        End If
        If Write_Out Then
            Scrn_Driver(CShort(Driver_ID))      ' added for tracking changes to the screen
        End If
        ' The formatted date changes once per day, and that triggers a clock sync of every online
        ' controller in this pass.
        If _lastSyncTime <> Format(Now, "ddd MMM dd, yyyy") Then
            _lastSyncTime = Format(Now, "ddd MMM dd, yyyy")
            Write_Clock_Sync = True
        End If

        ' Set while the controller scan runs and cleared at the end.
        Process_Online_Flag = True
        Online_Count = CShort(0)

        For N = 0 To 254
            If Controller(N).Status = 1 Then    ' This Controller Is online
                Online_Count = CShort(Online_Count + 1)
                Scrn_Controller(CUInt(CInt(N)))
                If Write_Clock_Sync Then
                    Clock_Sync(N)       ' synchronize the controller to the PC every 24 hours
                End If
                ' First-man-in settings are reloaded once per day per online controller.
                If Controller(N).FMI_Date <> Format(Now, "ddd MMM dd, yyyy") Then
                    Read_First_Man_In_VARS(N)
                End If
                For k = 1 To 2
                    If Controller(N).FirstMan(k) > 0 Then
                        ' Current time compares as an HHmm number: at 07:30, Val("00730") gives
                        ' 730, which must equal the stored check time. A check time of 0 disables
                        ' the alarm.
                        If Controller(N).AccessEvent = 0 And Val("0" & Format(Now, "HHmm")) = Controller(N).FirstManOpenCheckTime(k) And Controller(N).FirstManOpenCheckTime(k) > 0 And Controller(N).FirstManOpenAlarm(k) = False Then
                            ' Passes repeat many times within the matching minute, so this flag
                            ' keeps SA005 from being logged more than once.
                            Controller(N).FirstManOpenAlarm(k) = True
                            F_logevent("0", Driver_ID & "." & N & ".0.D" & (k), "SA005", "", "")
                        End If
                        If Controller(N).AccessEvent = 1 And Val("0" & Format(Now, "HHmm")) = Controller(N).FirstManCloseCheckTime(k) And Controller(N).FirstManCloseCheckTime(k) > 0 And Controller(N).FirstManCloseAlarm(k) = False Then
                            ' Same guard for the close alarm SA006, which applies while
                            ' AccessEvent is 1.
                            Controller(N).FirstManCloseAlarm(k) = True
                            F_logevent("0", Driver_ID & "." & N & ".0.D" & (k), "SA006", "", "")
                        End If
                    End If
                Next k
            End If
        Next N
        Process_Online_Flag = False
        Exit Sub

Err_p2a:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Flat lock number with 32 locks per controller: controller 2, lock 5 gives 32 * 1 + 5 = 37.
    ''' </summary>
    Public Function LockNum(ByVal c As Int16, ByVal l As Int16) As UInt32
        LockNum = CUInt(32 * (c - 1) + l)
    End Function

    ''' <summary>
    ''' Lock position within its controller, from 1 to 32: 37 gives 5, and 64 gives 32 rather than
    ''' 0.
    ''' </summary>
    Public Function LockAdrN(ByVal n As Int16) As UInt32
        Dim s2 As UInt32

        If n Mod 32 = 0 Then
            s2 = 32
        Else
            s2 = CUInt(n Mod 32)
        End If
        LockAdrN = s2
    End Function
    ''' <summary>
    ''' Inverse of LockNum as "controller.lock". Integer division comes before + and &amp; joins
    ''' last, so 37 gives "2.5", while multiples of 32 are handled separately so that 64 gives
    ''' "2.32".
    ''' </summary>
    Public Function LockAdr(ByVal n As Int16) As String
        If n Mod 32 = 0 Then
            LockAdr = n \ 32 & ".32"
        Else
            LockAdr = 1 + n \ 32 & "." & n Mod 32
        End If
    End Function

End Module
