' Runs the driver side of this module. Start_Main loads database settings through IS2_Lib,
' subscribes HandleISEvent to BoschManager events and starts a timer that drains the resulting
' queue through EventHandlerTimerFunction. Separately, main_ProcessRunner runs Main_Process, which
' polls until Shutdown_Flag is set: each pass executes file and database commands, then Process2
' periodically recounts doors against the licence and refreshes status screens. HandleISEvent and
' the timer share _eventQueue and _eventProcessing under _eventLock, so events are queued on the
' raising thread and handled on the timer thread by one caller at a time. The remaining routines
' seed event descriptions from an ini file, load region descriptions, map an index to a time zone
' name, check reader access through the ACL and ACRG tables, and convert lock numbers to dotted
' addresses.
Option Explicit On

Imports ADODB
Imports DalteDor
Imports System.Threading

Imports IS2000Common
Imports IS2000Common.Enums

Partial Module m_cnr

    ''' <summary>
    ''' Copies event definitions from sections 1 to 206 of Drivers\11002.ini under RemotePath into
    ''' event_descriptions. A row is added only when no row with that Event_ID exists and the
    ''' cleaned ID is exactly five characters long, so running it again adds nothing and leaves
    ''' existing rows unchanged.
    ''' </summary>
    Public Sub Add_EventDes()
        On Error GoTo err_Add_ED

        Dim Event_DES As New Recordset
        Dim TS As String
        Dim t As Integer
        Dim ID As String

        With Event_DES
            .ActiveConnection = DB_Access
            .CursorType = CursorTypeEnum.adOpenForwardOnly
            .LockType = LockTypeEnum.adLockOptimistic
            .CursorLocation = CursorLocationEnum.adUseClient
            'Loop thru the events
            For t = 1 To 206
                ID = Clean_Str(IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", CStr(t) + "", "Event_ID", False))
                ' Single quotes in the ID are doubled so that an apostrophe still forms a valid
                ' SQL literal; the recordset is opened and closed once per section.
                .Open("select * from event_descriptions where Event_ID = '" & Replace(ID, "'", "''") & "'")
                If .EOF = True And Len(ID) = 5 Then
                    .AddNew()
                    .Fields("event_id").Value = ID
                    TS = Clean_Str(IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", CStr(t) + "", "Description", False))
                    ' Only the first 50 characters of the description are stored.
                    .Fields("description").Value = Left(TS, 50)
                    TS = Clean_Str(IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", CStr(t) + "", "Log_Type", False))
                    ' The "0" prefix makes an empty Log_Type read as 0 instead of failing; for
                    ' example "" gives 0 and "3" becomes "03", which gives 3.
                    .Fields("log_type").Value = Val("0" & TS)
                    .Update()
                End If
                .Close()
            Next t
        End With

        Exit Sub
' On any error the message is shown, a pending AddNew is cancelled and the recordset is closed.
' Resume Next then continues at the statement after the one that failed, so the loop goes on to
' later sections.
err_Add_ED:
        show_err("Add_EventDes:  " & Err.Description)
        If Event_DES.State = ObjectStateEnum.adStateOpen Then
            If Event_DES.EditMode <> EditModeEnum.adEditNone Then Event_DES.CancelUpdate()
            Event_DES.Close()
        End If
        Resume Next
    End Sub
    ''' <summary>
    ''' Maps an index from 0 to 56 to a time zone name; for example 8 gives "Eastern Standard Time".
    ''' Any other value matches no case and returns an empty string.
    ''' </summary>
    Public Function Axis_TZ(ByVal j As Integer) As String

        Dim TZ As String
        TZ = ""

        Select Case j
            Case 0
                TZ = "UTC-11"
            Case 1
                TZ = "Hawaiian Standard Time"
            Case 2
                TZ = "Alaskan Standard Time"
            Case 3
                TZ = "Pacific Standard Time"
            Case 4
                TZ = "Mountain Standard Time"
            Case 5
                TZ = "Central Standard Time"
            Case 6
                TZ = "Central Standard Time (Mexico)"
            Case 7
                TZ = "SA Pacific Standard Time"
            Case 8
                TZ = "Eastern Standard Time"
            Case 9
                TZ = "Venezuela Standard Time"
            Case 10
                TZ = "Paraguay Standard Time"
            Case 11
                TZ = "Pacific SA Standard Time"
            Case 12
                TZ = "Atlantic Standard Time"
            Case 13
                TZ = "SA Western Standard Time"
            Case 14
                TZ = "Newfoundland Standard Time"
            Case 15
                TZ = "E. South America Standard Time"
            Case 16
                TZ = "UTC-02"
            Case 17
                TZ = "Azores Standard Time"
            Case 18
                TZ = "Cape Verde Standard Time"
            Case 19
                TZ = "GMT Standard Time"
            Case 20
                TZ = "W. Europe Standard Time"
            Case 21
                TZ = "Central European Standard Time"
            Case 22
                TZ = "GTB Standard Time"
            Case 23
                TZ = "Turkey Standard Time"
            Case 24
                TZ = "FLE Standard Time"
            Case 25
                TZ = "Egypt Standard Time"
            Case 26
                TZ = "Israel Standard Time"
            Case 27
                TZ = "South Africa Standard Time"
            Case 28
                TZ = "Middle East Standard Time"
            Case 29
                TZ = "Syria Standard Time"
            Case 30
                TZ = "Russian Standard Time"
            Case 31
                TZ = "Arab Standard Time"
            Case 32
                TZ = "Arabic Standard Time"
            Case 33
                TZ = "Iran Standard Time"
            Case 34
                TZ = "Arabian Standard Time"
            Case 35
                TZ = "Afghanistan Standard Time"
            Case 36
                TZ = "Pakistan Standard Time"
            Case 37
                TZ = "West Asia Standard Time"
            Case 38
                TZ = "India Standard Time"
            Case 39
                TZ = "Nepal Standard Time"
            Case 40
                TZ = "N. Central Asia Standard Time"
            Case 41
                TZ = "Myanmar Standard Time"
            Case 42
                TZ = "SE Asia Standard Time"
            Case 43
                TZ = "China Standard Time"
            Case 44
                TZ = "W. Australia Standard Time"
            Case 45
                TZ = "Tokyo Standard Time"
            Case 46
                TZ = "Korea Standard Time"
            Case 47
                TZ = "AUS Central Standard Time"
            Case 48
                TZ = "Cen. Australia Standard Time"
            Case 49
                TZ = "AUS Eastern Standard Time"
            Case 50
                TZ = "Central Pacific Standard Time"
            Case 51
                TZ = "New Zealand Standard Time"
            Case 52
                TZ = "Fiji Standard Time"
            Case 53
                TZ = "Russia Time Zone 11"
            Case 54
                TZ = "UTC+12"
            Case 55
                TZ = "Samoa Standard Time"
            Case 56
                TZ = "Tonga Standard Time"

        End Select

        Axis_TZ = TZ
    End Function

    ''' <summary>
    ''' Returns the time schedule that lets reader adr work under access level al in region Regs, or
    ''' 0 when none is found. A direct ACL row for the reader is tried first. Only if there is none
    ''' are the level's rows scanned for a nonzero ACRG_ID whose ACRG group lists the reader.
    ''' </summary>
    Public Function ACL_Check(Regs As Int16, al As Int16, ByVal adr As String) As Byte
        On Error GoTo ACL_Check_Err
        Dim r1 As New Recordset
        Dim t As Int16
        Dim TS As Int16

        ACL_Check = 0

        With r1
            .ActiveConnection = DB_Hardware
            .CursorType = CursorTypeEnum.adOpenForwardOnly
            .LockType = LockTypeEnum.adLockOptimistic
            .CursorLocation = CursorLocationEnum.adUseClient

            'Check to see if the reader is in the ACL or not.
            .Open(IS2_Lib.TSQL("select acl_id,device_address,time_schedule,region_id from ACL where ACL_ID = " & al & " and device_address = '" & Replace(adr, "'", "''") & "' and region_id = " & Regs))
            ' Cleared right after the query so that later checks of gbl_errnum reflect only what
            ' happens from this point on.
            gbl_errnum = 0
            If .EOF = False Then
                If db_err_proc() = True Then
                    .Close()
                    Exit Function
                End If
                ' A null or empty time_schedule becomes 0 through the "0" prefix. CByte limits the
                ' result to 0 to 255, and any larger value raises an error that goes to the
                ' handler.
                TS = Val("0" & .Fields("time_schedule").Value)
                ACL_Check = CByte(TS)
                .Close()
                Add_List("ACL_Check1:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & TS)
                Exit Function
            End If
            .Close()

            'The reader is not in the access level list,
            'so now we want to check if an Access Control Reader Group is involved,
            .Open(IS2_Lib.TSQL("select acl_id,acrg_id,time_schedule from ACL where ACL_ID = " & al & " and region_id = " & Regs))
            ' Reset so that the test at the top of the loop stops the scan only when gbl_errnum is
            ' raised after this query.
            gbl_errnum = 0

            While .EOF = False
                If gbl_errnum > 0 Then
                    Exit While
                End If
                ' A null or empty ACRG_ID reads as 0, so ACL rows without a group are skipped by
                ' the test below.
                t = CShort("" & Val("0" & .Fields("ACRG_ID").Value))
                'Check the acrg list for this reader
                If Val(t) > 0 Then
                    Dim Reader As New Recordset
                    Reader.ActiveConnection = DB_Hardware
                    Reader.CursorType = CursorTypeEnum.adOpenForwardOnly
                    Reader.LockType = LockTypeEnum.adLockOptimistic
                    Reader.CursorLocation = CursorLocationEnum.adUseClient
                    Reader.Open(IS2_Lib.TSQL("select * from ACRG where ACRG_ID = " & Val(t) & " and device_address = '" & Replace(adr, "'", "''") & "'"))
                    gbl_errnum = 0
                    If Reader.EOF = False Then
                        If db_err_proc() = True Then
                            Reader.Close()
                            .Close()
                            Exit Function
                        End If
                        ' The schedule is taken from the outer ACL row that names the group, not
                        ' from the ACRG row; both recordsets are closed before returning.
                        TS = Val("0" & .Fields("time_schedule").Value)
                        ACL_Check = CByte(TS)
                        .Close()
                        Reader.Close()
                        Add_List("ACL_Check2:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & TS & ")")
                        Exit Function
                    End If
                    Reader.Close()
                End If

                .MoveNext()
            End While
            .Close()

            'Reader was not allowed.
            Add_List("ACL_Check3:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & TS & ")")

            'end of With
        End With

        Exit Function
ACL_Check_Err:
        ' Error 91 (object variable not set) ends the function with the return value it has so
        ' far. Any other error continues after the failing statement.
        show_err(Err.Description)

        '''' Not in ACL List
        If (Err.Number = 91) Then
            Exit Function
        End If

        Resume Next
    End Function

    ''' <summary>
    ''' Runs Main_Process and, if an exception escapes it, logs the exception at Standard level and
    ''' then calls Shutdown.
    ''' </summary>
    Public Sub main_ProcessRunner()
        Try
            Main_Process()
        Catch ex As Exception
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Standard, "DRIVER FATAL ERROR")
            Logger.Instance.LogException(ISLoggingLevel.Standard, ex)
            Shutdown()
        End Try
    End Sub
    ''' <summary>
    ''' Loads region descriptions into RegDesc, indexed by region_id. Max_Regions comes from
    ''' global_settings and falls back to 20 when it is zero or missing. ReDim to Max_Regions + 1
    ''' provides indices 0 up to Max_Regions + 1.
    ''' </summary>
    Public Sub Refresh_RegDesc()
        On Error GoTo err_Refresh_RegDesc
        Dim R1 As New Recordset
        Dim t As Integer

        'Get the number of Regions that is selected in coms setup.
        Max_Regions = Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Max_Regions"))
        If Max_Regions = 0 Then Max_Regions = 20
        'Take the Number of Regions and Re-Dim the Region array.
        ReDim RegDesc(Max_Regions + 1)
        'Get the Region descriptions from DB
        With R1
            .ActiveConnection = DB_Hardware
            .CursorType = CursorTypeEnum.adOpenForwardOnly
            .LockType = LockTypeEnum.adLockOptimistic
            .CursorLocation = CursorLocationEnum.adUseClient
            .Open(IS2_Lib.TSQL("select region_id,description from region_descriptions order by region_id"))
            gbl_errnum = 0
            While .EOF = False
                If db_err_proc() = True Then
                    Exit Sub
                End If

                t = .Fields("region_id").Value
                ' Rows arrive sorted by region_id, so the first id above Max_Regions means every
                ' remaining id is above it too, and reading stops. For example, with Max_Regions
                ' 20, ids 1 to 20 are stored and reading stops at 21.
                If t <= Max_Regions Then
                    RegDesc(t) = "" & .Fields("description").Value
                    .MoveNext()
                Else
                    Exit While
                End If
            End While
            .Close()

            ' end of With
        End With

        Exit Sub

err_Refresh_RegDesc:
        show_err(Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Loops while Shutdown_Flag is False. On each pass it runs Exec_CMDs when FileRead is False
    ''' and the Commands folder under LocalPath holds a file, then runs Exec_dbCMDs and Process2,
    ''' then sleeps for passDelay milliseconds (TIMER_START_DELAY).
    ''' </summary>
    Public Sub Main_Process()
        On Error GoTo err_Main_Process
        Dim Last_Today() As Date            '-- Last day of drivers 
        Dim passDelay As Integer
        Dim ctlIndex As UInteger
        Dim TS As UInteger
        Dim CMD_File As String
        CMD_File = ""

        passDelay = TIMER_START_DELAY
        ReDim Last_Today(255)               '-- Create an array of 255
        TimerCount = 0

        For ctlIndex = 0 To 254
            '-- initialize all controllers to today's date.
            Last_Today(ctlIndex) = Today
        Next

        ' Checked once before the loop starts, so Refresh_Server_IP runs here only if the loop
        ' begins in the first second of a minute.
        If Now.Second = 0 Then Refresh_Server_IP()
        While Shutdown_Flag = False
            '-- Check to see if we are waiting for the first file.
            CMD_File = ""

            If FileRead = False Then
                CMD_File = Dir(LocalPath & "\Commands\*.*", vbNormal)
                '-- Keep checking the Commands directory for files.
                If Len(CMD_File) > 0 Then
                    '-- look at the first line of the file to see what we are doing!
                    Call Exec_CMDs()
                End If
            End If

            '-- Read the DriverCommands table and check for new commands
            Call Exec_dbCMDs()
            Call Process2()

            Thread.Sleep(passDelay)

        End While

        Exit Sub

' The error is shown and Resume Next continues after the failing statement, so the polling loop
' keeps running.
err_Main_Process:
        errName = "err_Main_Process"
        show_err("Main_Process:  (" & TS & "):  " & Err.Description)

        Resume Next
    End Sub

    ''' <summary>
    ''' Adds one to TimerCount on each call. When the count passes 100 (the 101st call since the
    ''' last reset), it recounts doors with DoorCount; if they exceed Features.Doors it logs an
    ''' event and calls Shutdown. The count then restarts at 0, and the driver and controller
    ''' screens are refreshed.
    ''' </summary>
    Private Sub Process2()
        On Error GoTo err_Process2

        Dim Cnt As Int16
        Dim TS As String = ""

        ' Set here so that the driver screen below is refreshed on every call.
        Write_Out = True
        TimerCount = TimerCount + 1
        If TimerCount > 100 Then
            ReaderCount = DoorCount() 'IS2200 Admin
            If ReaderCount > Features.Doors Then
                'license has been exceeded
                TS = Driver_ID & ""
                Call I_logevent("", TS, "HS003", "", 103, "License Exceeded")
                Call Add_List("License Exceeded:  You've exceeded the maximum allowed sub-controllers for this license.  Reader License=" & Features.Doors & "  ReaderCount=" & ReaderCount)
                Call Shutdown()
            End If
            TimerCount = 0
        End If

        If Write_Out = True Then
            Scrn_Driver(Driver_ID)
        End If

        ' Process_Online_Flag is True only while this scan runs. Online_Count is rebuilt from zero
        ' by counting the controllers 0 to 254 whose Status is 1.
        Process_Online_Flag = True
        Online_Count = 0
        '-- while we are doing this loop send the screen message to show the download status of all the controllers.
        For Cnt = 0 To 254
            If Controller(Cnt).Status = 1 Then
                Online_Count = Online_Count + 1
                Scrn_Controller(Cnt)
            End If
        Next
        Process_Online_Flag = False

        Exit Sub

err_Process2:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        Resume Next

    End Sub
    ''' <summary>
    ''' Combines a 1-based controller number c and a lock l into one number, with 32 locks per
    ''' controller; for example c=2, l=5 gives 32*1+5 = 37.
    ''' </summary>
    Public Function LockNum(c As Int16, l As Int16) As UInteger
        'one number is easy to see and deal with when changing.
        LockNum = 32 * (c - 1) + l
    End Function
    ''' <summary>
    ''' Returns the lock part (1 to 32) of a LockNum value. A multiple of 32 maps to 32 instead of
    ''' 0, so 37 gives 5 and 64 gives 32.
    ''' </summary>
    Public Function LockAdrN(n As Int16) As UInteger
        'This is the DB Address, 1.1, 1.2... 1.32, 2.1, 2.2... etc
        If n Mod 32 = 0 Then
            LockAdrN = 32
        Else
            LockAdrN = n Mod 32
        End If
    End Function
    ''' <summary>
    ''' Turns a LockNum value back into a dotted controller.lock string. For example 37 gives "2.5",
    ''' and 64 gives "2.32" because a multiple of 32 is the last lock of the controller before it.
    ''' </summary>
    Public Function LockAdr(n As Int16) As String
        'This is the DB Address, 1.1, 1.2... 1.32, 2.1, 2.2... etc
        If n Mod 32 = 0 Then
            LockAdr = (n \ 32) & "." & 32
        Else
            LockAdr = (1 + (n \ 32)) & "." & (n Mod 32)
        End If
    End Function
    ''' <summary>
    ''' Reads connection settings from the OS section after IS2_Lib.init. It then subscribes to
    ''' BoschManager events and creates the timer before calling Start, so the handler and queue
    ''' drain are in place before the manager runs.
    ''' </summary>
    Public Sub Start_Main()
        On Error GoTo err_Main

        Call IS2_Lib.init()

        IS2_Lib.ReadSys1("OS", "LocalPath")

        ' The "0" prefix makes a missing numeric setting read as 0.
        SQL_Server = Val("0" & IS2_Lib.ReadSys1("OS", "SQL_Server"))
        SQL_AppRole = Val("0" & IS2_Lib.ReadSys1("OS", "SQL_AppRole"))

        DB_AppName = IS2_Lib.ReadSys1("OS", "Database_AppName")
        DB_AppPassword = IS2_Lib.xKeyShow(IS2_Lib.ReadSys1("OS", "Database_AppPassword"), "KEY_PLACEHOLDER")


        ' When SQL_Server is 0 the user name and password are left empty; otherwise both are read
        ' from settings, and the password goes through xKeyShow like the app password.
        If SQL_Server = 0 Then
            DB_UserName = ""
            DB_Password = ""
        Else
            DB_UserName = IS2_Lib.ReadSys1("OS", "Database_UserName")
            DB_Password = IS2_Lib.ReadSys1("OS", "Database_Passwordn")
            DB_Password = IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER")
        End If
        IS2_Lib.SQL_Server = SQL_Server

        DB_Timeout = Val("0" & IS2_Lib.ReadSys1("OS", "Database_Timeout"))

        UK_Date = Val("0" & IS2_Lib.ReadSys1("OS", "UK_Date"))

        Add_List("About to Start Bosch Instance")
        'Subscribe to the EventHandler

        AddHandler BoschManager.Instance.EventAvailable, AddressOf HandleISEvent

        _tcb = New TimerCallback(AddressOf EventHandlerTimerFunction)
        ' The timer first fires after TIMER_START_DELAY milliseconds and then every
        ' EVENT_CHECK_INTERVAL milliseconds, calling EventHandlerTimerFunction on a thread-pool
        ' thread each time.
        _eventTimer = New Timer(_tcb, Nothing, TIMER_START_DELAY, EVENT_CHECK_INTERVAL)

        BoschManager.Instance.Start()
        Add_List("Finished Bosch Instance")

        Exit Sub

err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description)

        Resume Next

    End Sub

    ''' <summary>
    ''' Writes only when Debug_Mode is above 0. It appends a timestamped line to errors.log under
    ''' LocalPath, creating the file if it is absent. When ZULU_Time is nonzero, the timestamp is
    ''' Now shifted back by the GMT seconds from Get_GMT.
    ''' </summary>
    Public Sub err_Log(ByVal msg As String)
        Dim t As Short
        If Debug_Mode > 0 Then
            GMT = Get_GMT()
            t = FreeFile()
            If Len(Dir(LocalPath & "\errors.log")) > 0 Then
                FileOpen(t, LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(t, LocalPath & "\errors.log", OpenMode.Output)
            End If
            Dim dateTimeToPrint As String

            If ZULU_Time = 0 Then
                dateTimeToPrint = Now
            Else
                dateTimeToPrint = DateAdd(DateInterval.Second, -GMT, Now).ToString
            End If
            PrintLine(t, dateTimeToPrint & ":  " & msg)
            FileClose(t)
        End If
    End Sub
    ''' <summary>
    ''' Shows a message box only when Display_MCS is set and returns its result; otherwise it
    ''' returns 0 without prompting.
    ''' </summary>
    Public Function MBOX(p As String, Optional b As Short = 0, Optional t As String = "", Optional h As String = "", Optional c As Short = 0) As Short
        MBOX = 0
        If Display_MCS Then
            MBOX = MsgBox(p, b, t)
        End If
    End Function

    ''' <summary>
    ''' Runs on whichever thread raises EventAvailable and only enqueues the message under
    ''' _eventLock, leaving processing to the timer callback.
    ''' </summary>
    Private Sub HandleISEvent(ByVal sender As Object, ByVal msg As ISMessageArgs)
        SyncLock _eventLock
            _eventQueue.Enqueue(msg.message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drains _eventQueue in arrival order. The _eventProcessing flag is tested and set under the
    ''' lock, so a timer tick that overlaps a running drain returns at once and only one thread
    ''' calls ProcessISEvent at a time.
    ''' </summary>
    Public Sub EventHandlerTimerFunction(randomObject As Object)

        Dim IS_Message As ISMessage
        SyncLock _eventLock
            'need to allow one process at a time
            If (_eventProcessing = True) Then
                'OK to fail current cycle.
                Exit Sub
            End If
            _eventProcessing = True
        End SyncLock

        Try
            ' The lock is held only while dequeuing, not during ProcessISEvent, so HandleISEvent
            ' can keep adding messages meanwhile; the loop ends once the queue is empty.
            Do
                SyncLock _eventLock
                    If Not _eventQueue.Any() Then Exit Do
                    IS_Message = _eventQueue.Dequeue()
                End SyncLock
                ProcessISEvent(IS_Message)
            Loop
        Catch ex As Exception
            Logger.Instance.LogException(ISLoggingLevel.Standard, Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb EventHandlerTimerFunction ", "", ex)
        Finally
            IS_Message = Nothing
            SyncLock _eventLock
                _eventProcessing = False
            End SyncLock

        End Try
    End Sub

End Module
