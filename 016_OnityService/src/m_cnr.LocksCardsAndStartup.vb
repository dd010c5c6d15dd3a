' Turns lock commands into door settings, card records and event logging that go through
' OnityInterface.WAPManager. It also looks up a card's time schedule in the ACL and ACRG tables,
' and runs a periodic pass that imports event files, walks controller slots 0 to 254 with 32 locks
' each, and checks the licensed lock count. A lock is addressed by a flat number from LockNum, and
' LockAdr turns that number back into "controller.lock" text. Start_Main must run first, because
' it creates IS2_Lib, hooks WAP events to WAP_EventAvailable and reads the database settings that
' later calls depend on.
Imports Microsoft.Win32

Partial Module m_cnr



   


    ''' <summary>
    ''' Reads the site ID from a LocalMachine registry value, opening the key for write access. If
    ''' the subkey is absent, OpenSubKey returns Nothing and the GetValue call throws.
    ''' </summary>
    Private Function GetSiteID()
        Dim xkey As RegistryKey
        Dim xsid As UInteger
        xkey = Registry.LocalMachine.OpenSubKey("Software\\JALBELIX Corporation\\IS2000\\OS\\", True)
        xsid = CType(xkey.GetValue("Onity_Site_ID"), UInteger)
        Return xsid
    End Function

    ''' <summary>
    ''' Expects a space-separated command: token 2 is the controller, 3 the sub-lock, 4 to 9 the
    ''' timing and radio values, and 10 an option byte. The lock name is read separately, from
    ''' between double quotes.
    ''' </summary>
    Public Sub Update_Lock(ByVal xcmnd As String)
        Dim s2() As String
        Dim xcid As UInt32
        Dim s2a() As String
        Dim xcdr As UInt32
        Dim xlock As UInt32
        Dim xTempBits As String
        Dim args As New OnityInterface.LockSettings
        Dim evtList As New List(Of OnityInterface.EventID)
        Dim lockName As String

        xcmnd = Trim$(xcmnd)
        s2 = Split(xcmnd, " ")
        ' Val reads only a leading number, so a non-numeric token becomes 0 rather than an error.
        xcid = Val(s2(2))
        xcdr = Val(s2(3))
        ' Controller 2, sub-lock 5 gives flat lock number 32*1+5 = 37, the address WAPManager
        ' expects.
        xlock = LockNum(xcid, xcdr)
        lockName = ""

        s2a = Split(xcmnd, """")
        ' The name is the text between the first two quote marks. A command with no quote leaves
        ' s2a with one element, and this index throws.
        lockName = Trim$(s2a(1))

        args.badgeLength = Badge_Length
        args.issueCodeLength = Reissue_Length
        args.issueCodeLookAhead = 5
        args.dateFormat = OnityInterface.OnityDateFormat.MMDDYY
        args.authorization = 0                                      'Reserved.
        args.hostWaitTime = 5                                       'Reserved.
        args.lockRetryCount = 3
        args.lockTimeout = 5
        args.LMSRetryCount = 3
        args.LMSTimeout = 6
        args.wapChannelID = Val("0" & Controller(xcid).Channel_ID)
        args.lockName = lockName
        args.enableDST = 1
        ' An open time of 0 is replaced by 6, so a lock is never sent a zero unlock period.
        If Val(s2(5)) = 0 Then
            args.standardOpenTime = 6
        Else
            args.standardOpenTime = Val(s2(5))
        End If
        args.radioPower = Val(s2(6))
        args.enableDoorHeldAlarm = True

        ' The door-held time is twice token 4, with a minimum of 5. For example, 2 gives 4, which
        ' is raised to 5, while 4 gives 8. The alarm time below copies this value.
        If 2 * Val(s2(4)) < 5 Then
            args.doorHeldOpenTime = 5
        Else
            args.doorHeldOpenTime = 2 * Val(s2(4))
        End If
        args.doorHeldOpenAlarmTime = args.doorHeldOpenTime

        args.extendedOpenTime = Val(s2(8))
        args.extendedDoorHeldOpen = Val(s2(9))


        ' Right keeps exactly eight characters, padding with zeros on the left. The rightmost
        ' character (position 8) drives the keypad, and each later flag reads one position further
        ' left. Position 1 is never read.
        xTempBits = Right("00000000" & Dec2Bin(Val(s2(10))), 8)

        ' Prefixing "0" makes Val return 0 for an empty character instead of failing.
        args.enableKeypad = BitBool(Val("0" & Mid(xTempBits, 8, 1)))
        args.enableOfficeMode = BitBool(Val("0" & Mid(xTempBits, 7, 1)))
        args.enableBlockedMode = BitBool(Val("0" & Mid(xTempBits, 6, 1)))
        args.enableBuzzer = BitBool(Val("0" & Mid(xTempBits, 5, 1)))
        args.enableLatchMonitor = BitBool(Val("0" & Mid(xTempBits, 4, 1)))
        args.enableDoorSensor = BitBool(Val("0" & Mid(xTempBits, 3, 1)))
        args.cardPrecedence = BitBool(Val("0" & Mid(xTempBits, 2, 1)))

        ' Frequency agility comes from the controller record rather than the command. Any nonzero
        ' value, or a blank treated as 0, sets the boolean.
        args.frequencyAgility = Not (Val("0" & Controller(xcid).Frequency_Agility) = 0)
        ' The heartbeat is clamped to at least 60. A token of 30 becomes 60, and 120 stays 120.
        If Val("0" & s2(7)) < 60 Then
            args.heartbeatRate = 60
        Else
            args.heartbeatRate = Val("0" & s2(7))
        End If

        args.enableAFCExit = False
        args.enableAFCEntry = False
        args.enableAFCRelock = False
        args.deadboltEndAFC = True
        args.relockTimer = 12

        ' Every event in this list is sent as args.priorityEvents with the settings.
        evtList.Add(OnityInterface.EventID.WAP_COMM_FAILURE)
        evtList.Add(OnityInterface.EventID.WAP_COMM_RESTORED)
        evtList.Add(OnityInterface.EventID.FORCED_ENTRY)
        evtList.Add(OnityInterface.EventID.DOOR_CLOSED)
        evtList.Add(OnityInterface.EventID.PSUP_RECOVERY)
        evtList.Add(OnityInterface.EventID.MANUAL_PSDOWN_RECOVERY)
        evtList.Add(OnityInterface.EventID.LOCK_LOCKDOWN)
        evtList.Add(OnityInterface.EventID.LOCK_LOCKDOWN_RECOVERY)
        evtList.Add(OnityInterface.EventID.OFFICE_MODE_BEGIN)
        evtList.Add(OnityInterface.EventID.BLOCKED_MODE_BEGIN)
        evtList.Add(OnityInterface.EventID.INTERCEPTS_RESET)
        evtList.Add(OnityInterface.EventID.CNR_REQ)
        evtList.Add(OnityInterface.EventID.UNLOCK_CMD)
        evtList.Add(OnityInterface.EventID.NORMAL_MODE_BEGIN)
        evtList.Add(OnityInterface.EventID.LOCK_MODE_BEGIN)
        evtList.Add(OnityInterface.EventID.UNLOCK_MODE_BEGIN)
        evtList.Add(OnityInterface.EventID.LOCK_CMD)
        evtList.Add(OnityInterface.EventID.ACCESS_GRANTED)
        evtList.Add(OnityInterface.EventID.ACCESS_GRANTED_OVERRIDE)
        evtList.Add(OnityInterface.EventID.ACCESS_DENIED_INVALID_CRC)

        args.priorityEvents = evtList
        ' The controller number and the flat lock number together select the door whose settings
        ' are replaced.
        OnityInterface.WAPManager.Instance.UpdateDoorSettings(xcid, xlock, args)

        ' The log lines use Driver_ID and the sub-lock number, not the flat lock number.
        Log_Error_Events("Lock Update Settings for " & Driver_ID & "." & xcdr & ":  Keypad=" & args.enableKeypad & "  Frequency Agility=" & args.frequencyAgility & " Buzzer:" & args.enableBuzzer)
        Log_Error_Events("Lock Update Settings for " & Driver_ID & "." & xcdr & ":  Heartbeat=" & args.heartbeatRate)
        Log_Error_Events("Lock Update Settings for " & Driver_ID & "." & xcdr & ":  Lock Name=" & args.lockName)
        Log_Error_Events("Lock Update Settings for " & Driver_ID & "." & xcdr & ":  Open Time=" & args.standardOpenTime & "  Shunt Time:" & args.doorHeldOpenTime & "   ADA:" & args.extendedOpenTime & "    ADA DHO:  " & args.extendedDoorHeldOpen)
    End Sub

    ''' <summary>
    ''' Returns the time-schedule byte for ACL al in region Regs at reader adr. An ACL row naming
    ''' that reader wins first. Otherwise each ACL row's ACRG group is checked for the reader. The
    ''' function returns 0 when nothing matches or a database error is flagged.
    ''' </summary>
    Public Function ACL_Check(ByVal Regs As Short, ByVal al As Short, ByVal adr As String) As Byte
        On Error GoTo err_ACL_Check

        Dim xTSR As Byte
        Dim iRs As ADODB.Recordset, ACRXrs As ADODB.Recordset
        Dim xCode As Short
        Dim xACRG As Short

        xTSR = 0
        iRs = New ADODB.Recordset
        With iRs
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Single quotes in the address are doubled so the string literal stays intact. The
            ' numeric IDs are concatenated directly.
            .Open(TSQL("select acl_id,device_address,time_schedule,region_id from ACL where ACL_ID = " & al & " and device_address = '" & Replace(adr, "'", "''") & "' and region_id = " & Regs))
            ' gbl_errnum is cleared just before db_err_proc is consulted, so only errors from this
            ' query count.
            gbl_errnum = 0
            If (.EOF = False) Then
                If db_err_proc() = True Then
                    .Close()
                    Return xTSR
                End If
                xCode = Val("0" & .Fields("time_schedule").Value)
                ' A schedule above 255 makes CByte raise an overflow. The handler then resumes at
                ' the next statement with xTSR still 0.
                xTSR = CByte(xCode)
                .Close()
                Log_Error_Events("ACL_Check1:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & xCode)
                Return xTSR
            Else
                .Close()
                ' No direct match was found, so the same recordset is reopened over every ACL row
                ' for this ACL and region, whatever its reader.
                .Open(TSQL("select acl_id,acrg_id,time_schedule from ACL where ACL_ID = " & al & " and region_id = " & Regs))
            End If
            Do Until .EOF = True
                ' A null or blank ACRG_ID becomes 0, and 0 skips the group lookup for that row.
                xACRG = Val("" & Val("0" & .Fields("ACRG_ID").Value))
                If xACRG > 0 Then
                    ACRXrs = New ADODB.Recordset
                    With ACRXrs
                        .ActiveConnection = DB_Hardware
                        .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        .LockType = ADODB.LockTypeEnum.adLockOptimistic
                        .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        ' The group query checks whether reader adr belongs to this ACL row's
                        ' group.
                        .Open(TSQL("select * from ACRG where ACRG_ID = " & xACRG & " and device_address = '" & Replace(adr, "'", "''") & "'"))
                        gbl_errnum = 0
                        If (.EOF = False) Then
                            If db_err_proc() = True Then
                                .Close()
                                iRs.Close()
                                Return xTSR
                            End If
                            ' On a group match, the schedule is taken from the current ACL row
                            ' (iRs), not from the ACRG row.
                            xCode = Val("0" & iRs.Fields("time_schedule").Value)
                            xTSR = CByte(xCode)
                            iRs.Close()
                            .Close()
                            Log_Error_Events("ACL_Check2:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & xCode & ")")
                            Return xTSR
                        Else
                            .Close()
                        End If
                    End With
                End If
                iRs.MoveNext()
            Loop
            iRs.Close()

            Log_Error_Events("ACL_Check3:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & xCode & ")")
            Return xTSR
        End With

' Error 91 (object variable not set) returns whatever xTSR holds. Any other error continues with
' the next statement.
err_ACL_Check:
        show_err(Err.Description)
        If Err.Number = 91 Then
            Return xTSR
        Else
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Builds a one-element user list and sends it to a single lock through AddOrModifyUser. The
    ''' same call is used whether the user is new or already present.
    ''' </summary>
    Public Sub Add_Card(ByVal r As Short, ByVal cnr As UInt32, ByVal xmg As String)
        Dim xn As Short
        Dim xsubcode As Short
        Dim xLockAdr As UInt32
        Dim xBadge As UInt64
        Dim xIssue As UInt32
        Dim xTimeSchedule As Byte
        Dim xCard As OnityInterface.OnityUser
        Dim xADA As Boolean = False
        Dim xlockOwner As Boolean = False

        xn = 0
        Dim cardList As New List(Of OnityInterface.OnityUser)

        Log_Error_Events("Checking Add Card " & xBadge & " to WAP " & cnr)

        xCard = New OnityInterface.OnityUser
        xCard.badgeID = xBadge
        xCard.issueCode = xIssue
        xCard.timeScheduleID = xTimeSchedule
        xCard.dateFormat = OnityInterface.OnityDateFormat.MMDDYY
        xCard.lockOwner = xlockOwner
        ' Blocking override always follows the lock-owner flag, so the two are sent equal.
        xCard.blockingOverride = xlockOwner
        xCard.ADA = xADA
        cardList.Add(xCard)

        Log_Error_Events("Send to WAP " & cnr & " Lock " & xsubcode & " -> Add Card " & xBadge & " with TS " & xTimeSchedule)
        xLockAdr = LockNum(cnr, xsubcode)
        ' The badge length, reissue length and MMDDYY format match the values Update_Lock sends in
        ' the door settings.
        OnityInterface.WAPManager.Instance.AddOrModifyUser(cnr, xLockAdr, Badge_Length, Reissue_Length, OnityInterface.OnityDateFormat.MMDDYY, cardList)
        xCard = Nothing

    End Sub

    ''' <summary>
    ''' Runs one housekeeping pass. It imports pending event files, refreshes the screen, counts
    ''' active locks, raises delayed IO011 events, re-requests IO from stale controllers, and shuts
    ''' down when the licence count is exceeded.
    ''' </summary>
    Private Sub Process2()
        On Error GoTo err_Process2

        Dim db_condition As String
        Dim xdb As String, xdb9 As String, xErr_Msg As String
        Dim xcampb As String
        Dim xEvtBypass As String
        Dim xLock_name As String
        Dim i1 As Short
        Dim i As Short
        Dim sqlstr As String

        ' Write_Out is forced on, so the screen refresh calls below run on every pass.
        Write_Out = True

        Process_Evt_Files()

        ' TimerCount cycles 0 through 8 and then wraps back to 0.
        TimerCount = TimerCount + 1
        If TimerCount > 8 Then TimerCount = 0
        'End of duty for statusboard.

        If Write_Out = True Then
            Call Scrn_Driver(Driver_ID)
        End If

        ' The reader count is rebuilt from zero on each pass, so the licence check reflects
        ' current status only.
        OS.ReaderCount = 0
        'Initialize Controller
        For i = 0 To 254
            'and Process Statusboard
            If Controller(i).Status = 1 Then
                For i1 = 1 To 32
                    ' Only a status value of 3 in slot 2 of a lock's status entry counts toward
                    ' the licensed reader total.
                    Select Case STAT_CNTRL(i, i1, 2)
                        Case 3
                            OS.ReaderCount = OS.ReaderCount + 1
                        Case Else
                    End Select
                    If Controller(i).DC_Flag(i1) = True Then
                        ' Once the time stored in DC_Time has passed, one IO011 event is logged
                        ' for that lock's ".I1" input. The flag is then cleared so it fires only
                        ' once.
                        If DateDiff(DateInterval.Second, Controller(i).DC_Time(i1), Now) > 0 Then
                            xdb = "0"
                            F_logevent(xdb, Driver_ID & "." & LockAdr(LockNum(i, i1)) & ".I1", "IO011", "", "")
                            Controller(i).DC_Flag(i1) = False   'Clear the flag.
                        End If
                    End If
                Next i1
                If Controller(i).StatusTimer = 0 Then
                    Controller(i).StatusTimer = Timer
                End If
                If Controller(i).DownloadTimer = 0 Then
                    Controller(i).DownloadTimer = Timer
                Else
                    'Check to see if we Request IOs from controllers which are active
                    Dim sd As Double
                    ' Timer counts seconds since midnight, so the gap is tested in both
                    ' directions. For example, a stored 100 and a current 170 gives -70, which
                    ' triggers a re-request. Resetting to 0 lets the next pass reseed the timer.
                    sd = Controller(i).DownloadTimer - Timer
                    Select Case sd
                        Case Is > 60, Is < -60
                            'Re-Download the Controller.
                            Controller(i).DownloadTimer = 0
                            Request_IO(i, False)
                        Case Else
                    End Select

                End If
                If Write_Out = True Then
                    Call Scrn_Controller(i)
                End If
            Else

            End If
        Next i

        ' OS.Features.OWL is the allowed lock count. Exceeding it logs HS003 and calls Shutdown.
        If OS.ReaderCount > OS.Features.OWL Then
            'We have exceeded the max number of OWL Locks.
            I_logevent("", Driver_ID & "", "HS003", "", 103, "License Exceeded")
            Log_Error_Events("License Exceeded:  You've exceeded the maximum allowed sub-controllers for Demo Mode.  OWL Locks=" & OS.Features.OWL & "  ReaderCount=" & OS.ReaderCount)
            Shutdown()
        End If
        Exit Sub

err_Process2:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

    Public Function Evt_Buffer_Check(ByVal c As Short, ByVal l As Short, ByVal evt As String) As Boolean
        Dim i As Short
        Dim p As String

        'Return True if the violation for this lock matches the evt input.
        Evt_Buffer_Check = False
        ' Empty slots are skipped, since a cleared entry can sit before later ones. A matched entry
        ' is cleared, so a match is consumed only once.
        For i = 0 To 999
            ' Each controller and lock pair owns 1000 message slots. Only the first matching slot
            ' is cleared, so duplicate entries stay for later calls.
            p = LockMsg(c, l, i)
            If p = "" Then Continue For
            If p = evt Then
                LockMsg(c, l, i) = ""
                Evt_Buffer_Check = True
                Exit For
            End If
        Next i

    End Function
    ''' <summary>
    ''' Uses 32 locks per controller. Controller 1, lock 1 gives 1, and controller 3, lock 32 gives
    ''' 96.
    ''' </summary>
    Public Function LockNum(ByVal c As Short, ByVal l As Short) As UInt32
        LockNum = 32 * (c - 1) + l

    End Function

    ''' <summary>
    ''' Returns only the lock position, 1 to 32, within its controller. For example, 64 gives 32 and
    ''' 65 gives 1.
    ''' </summary>
    Public Function LockAdrN(ByVal n As Short) As UInt32
        Dim s As String
        Dim s1 As UInt32

        If n Mod 32 = 0 Then
            s = (n \ 32) & ".32"
            s1 = 32
        Else
            s = (1 + (n \ 32)) & "." & (n Mod 32)
            s1 = n Mod 32
        End If

        LockAdrN = s1

    End Function

    ''' <summary>
    ''' Reverses LockNum into "controller.lock" text. A multiple of 32 needs its own branch, because
    ''' otherwise 64 would read "3.0" instead of "2.32". Likewise 37 gives "2.5" and 65 gives "3.1".
    ''' </summary>
    Public Function LockAdr(ByVal n As Short) As String
        Dim s As String

        If n Mod 32 = 0 Then
            s = (n \ 32) & ".32"
        Else
            s = (1 + (n \ 32)) & "." & (n Mod 32)
        End If

        LockAdr = s

    End Function

    Public Sub Start_Main()
        On Error GoTo err_Main

        Dim db_condition As String
        Dim xdb As String

        ' The library is late-bound through CreateObject. The event handler is attached before
        ' init so that no WAP events are missed.
        IS2_Lib = CreateObject("IS2000_Library.LibFunctions")
        AddHandler OnityInterface.WAPManager.Instance.EventAvailable, AddressOf WAP_EventAvailable
        IS2_Lib.init()

        xdb = IS2_Lib.readsys2("OS", "LocalPath")
        SQL_Server = IS2_Lib.readsys2("OS", "SQL_Server")

        ' When SQL_Server is 0, the credentials are left blank. Otherwise the stored password is
        ' passed through IS2_Lib.xKeyShow before use.
        Select Case SQL_Server
            Case 0
                DB_UserName = ""
                DB_Password = ""
            Case Else
                DB_UserName = IS2_Lib.readsys2("OS", "Database_UserName")
                DB_Password = IS2_Lib.readsys2("OS", "Database_Passwordn")
                DB_Password = IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER")
        End Select

        IS2_Lib.SQL_Server = SQL_Server

        ' Prefixing "0" makes a missing setting read as 0 instead of failing in Val.
        DB_Timeout = Val("0" & IS2_Lib.readsys2("OS", "Database_Timeout"))
        'Define UK File Date form
        UK_Date = Val("0" & IS2_Lib.readsys2("OS", "UK_Date")) '1=Date form is UK Style; 0=Date form is US Style

        'Driver_Service
        Driver_Service = Val("0" & IS2_Lib.readsys2("OS", "Driver_Service")) '1=Duty Machine; 0=IS2000 NonDuty Machine
        Exit Sub
err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description)
        ' Resume Next lets the remaining settings still load after a failed read.
        Resume Next
    End Sub
    ''' <summary>
    ''' Imports queued .alm files first, then .evt files, from LocalPath\Events. Each file's keys
    ''' "0" through "5" in section OS become the I_logevent arguments, with key 4 taken as a number.
    ''' </summary>
    Public Sub Process_Evt_Files()
        On Error GoTo err_Process_Evt_Files
        Dim w_dir_event As String = ""
        Dim k As Short
        Dim temp As String = ""
        Dim var(0 To 5) As String

        ' Process_Flag blocks re-entry while a previous import is still running. Import happens
        ' only when StandAlone_Mode is 0.
        If Process_Flag = True Then
        Else
            Process_Flag = True
            If StandAlone_Mode = 0 Then
                'ALM Files
                w_dir_event = Dir$(LocalPath & "\Events\*.alm")
                If Len(w_dir_event) > 0 Then
                    Do While Len(w_dir_event) > 0
                        For k = 0 To 5 'read info from the file
                            var(k) = ""
                            var(k) = IS2_Lib.read_info(LocalPath & "\Events\" & w_dir_event, "OS", "" & k)
                        Next k
                        I_logevent(var(0), var(1), var(2), var(3), Val("0" & var(4)), var(5))
                        ' A file is deleted only when logging set no data error, so failed files
                        ' are retried on a later pass.
                        If Data_Error = False Then
                            Kill(LocalPath & "\Events\" & w_dir_event)
                        End If
                        ' Dir$ with no argument continues the enumeration begun with the pattern
                        ' above.
                        w_dir_event = Dir$()
                    Loop
                End If

                'EVT Files
                w_dir_event = Dir$(LocalPath & "\Events\*.evt")
                If Len(w_dir_event) > 0 Then
                    Do While Len(w_dir_event) > 0
                        For k = 0 To 5 'read info from the file
                            var(k) = ""
                            var(k) = IS2_Lib.read_info(LocalPath & "\Events\" & w_dir_event, "OS", "" & k)
                        Next k
                        I_logevent(var(0), var(1), var(2), var(3), Val("0" & var(4)), var(5))
                        If Data_Error = False Then
                            Kill(LocalPath & "\Events\" & w_dir_event)
                        End If
                        w_dir_event = Dir$()
                    Loop
                End If
            End If
            Process_Flag = False
        End If
        Exit Sub
err_Process_Evt_Files:
        errName = "err_Process_Evt_Files"
        show_err("Process_Evt_Files:  " & Err.Description)
        ' Resume Next carries on to the flag reset, so one bad file does not leave Process_Flag
        ' stuck on.
        Resume Next
    End Sub

End Module
