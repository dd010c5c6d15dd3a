' Runs the driver's polling loop and the lookups it relies on. Start_Main reads system settings
' and database credentials, subscribes to the DMP manager's event stream and starts a polling
' timer. Main_Process then repeats three steps until Shutdown_Flag is set: run queued file and
' database commands, refresh the driver and controller screens, then sleep. Events from the
' manager go onto a shared queue under _eventLock, and the timer callback drains that queue, with
' _eventProcessing keeping drains from overlapping. Helpers resolve ACL time schedules, map lock
' numbers to "controller.lock" addresses and rewrite event addresses and point text.
Imports DMPInterface
Imports ADODB
Imports System
Imports System.ServiceProcess
Imports System.Threading
Imports Microsoft.VisualBasic
Imports System.IO
Imports IS2000Common
Imports IS2000Common.BaseClass
Imports IS2000Common.Enums

Partial Module m_cnr
#Region "Declarations"

#End Region

    ''' <summary>
    ''' Returns the time schedule that grants an ACL access at a reader in a region, or 0 when
    ''' nothing matches. It first looks for an ACL row naming the reader directly. Failing that, it
    ''' walks the region's ACL rows that name an ACRG group and stops at the first group containing
    ''' the reader. For example, ACL 5 in region 1 with no direct row, but with an ACRG 7 row
    ''' listing the reader, returns that ACL row's time_schedule.
    ''' </summary>
    Public Function ACL_Check(Regs As Short, al As Short, adr As String) As Byte
        On Error GoTo err_Area
        ACL_Check = 0

        Dim rst As Recordset
        Dim a1 As Short
        Dim rst2 As Recordset
        With DB_Hardware
            rst = New Recordset
            rst.ActiveConnection = DB_Hardware
            rst.CursorType = CursorTypeEnum.adOpenForwardOnly
            rst.LockType = LockTypeEnum.adLockOptimistic
            rst.CursorLocation = CursorLocationEnum.adUseClient
            ' Quotes in the address are doubled so it stays inside the SQL literal, while the
            ' region and ACL numbers are embedded as numbers.
            rst.Open(IS2_Lib.TSQL("select acl_id,device_address,time_schedule,region_id from ACL where ACL_ID = " & al & " and device_address = '" & Replace(adr, "'", "''") & "' and region_id = " & Regs))
            gbl_errnum = 0
            If rst.EOF = False Then
                If db_err_proc() Then rst.Close() : Exit Function
                ' Prefixing "0" before Val turns a Null or empty column into 0 and leaves "12" as
                ' 12. A schedule above 255 fails CByte, and the handler resumes past the
                ' assignment, so the result stays 0.
                a1 = CShort(Val("0" & rst.Fields("time_schedule").Value))
                ACL_Check = CByte(a1)
                rst.Close()
                Add_List("ACL_Check1:  " & "ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & a1)
                Exit Function
            End If
            rst.Close()
            ' The fallback reads every ACL row for the region, whatever its device address, so
            ' that reader groups can grant access.
            rst.Open(IS2_Lib.TSQL("select acl_id,acrg_id,time_schedule from ACL where ACL_ID = " & al & " and region_id = " & Regs))
            gbl_errnum = 0
            While rst.EOF = False
                ' The loop stops once gbl_errnum turns positive; it is cleared after each Open.
                If gbl_errnum > 0 Then Exit While
                ' A Null ACRG_ID becomes 0, and that row is skipped.
                Dim acrg As Short = CShort(Val("0" & rst.Fields("ACRG_ID").Value) & "")
                If Val(acrg) > 0 Then
                    rst2 = New Recordset
                    rst2.ActiveConnection = DB_Hardware
                    rst2.CursorType = CursorTypeEnum.adOpenForwardOnly
                    rst2.LockType = LockTypeEnum.adLockOptimistic
                    rst2.CursorLocation = CursorLocationEnum.adUseClient
                    rst2.Open(IS2_Lib.TSQL("select * from ACRG where ACRG_ID = " & Val(acrg) & " and device_address = '" & Replace(adr, "'", "''") & "'"))
                    gbl_errnum = 0
                    If rst2.EOF = False Then
                        If db_err_proc() Then
                            rst2.Close()
                            rst.Close()
                            Exit Function
                        End If
                        ' The schedule comes from the outer ACL row; the ACRG row only confirms
                        ' that the reader belongs to the group.
                        a1 = CShort(Val("0" & rst.Fields("time_schedule").Value))
                        ACL_Check = CByte(a1)
                        rst.Close()
                        rst2.Close()
                        Add_List("ACL_Check2:  " & "ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & a1 & ")")
                        Exit Function
                    Else
                        rst2.Close()
                    End If
                End If
                rst.MoveNext()
            End While
            rst.Close()
            ' With no match, a1 is still 0, so the log line reports 0.
            Add_List("ACL_Check3:  " & "ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & a1 & ")")
        End With
        Exit Function
err_Area:
        show_err(Err.Description)
        ' Error 91 ends the function with whatever result is set so far; any other error resumes
        ' at the next statement.
        If Err.Number = 91 Then Exit Function
        Resume Next
    End Function

    ''' <summary>
    ''' Wrapper process that encapuslates the Main_Process
    ''' to allow for a global level handler to trap errors
    ''' that otherwise may stop the main process
    ''' </summary>
    Public Sub main_ProcessRunner()
        ' Any exception that escapes Main_Process is logged and followed by Shutdown, so the
        ' driver stops instead of dying silently.
        Try
            Main_Process()

        Catch ex As Exception
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Errors, "DRIVER FATAL ERROR")

            Logger.Instance.LogException(ISLoggingLevel.Errors, ex)

            Shutdown()
        End Try
    End Sub

    Public Sub Refresh_RegDesc()
        ' Refresh the array holding region descriptions.
        On Error GoTo err_Refresh_RegDesc
        ' A missing or zero setting falls back to 20 regions. The array covers indexes 0 to
        ' Max_Regions + 1 and is indexed directly by region_id.
        Max_Regions = CShort(Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Max_Regions")))
        If Max_Regions = 0 Then Max_Regions = 20
        ReDim RegDesc(Max_Regions + 1)
        ' Load current region desription array
        Dim rs As Recordset
        rs = New Recordset
        With DB_Hardware
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenForwardOnly
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select region_id,description from region_descriptions order by region_id"))
            gbl_errnum = 0
            While rs.EOF = False
                If db_err_proc() Then Exit Sub
                Dim reg_id = CInt(rs.Fields("region_id").Value)
                ' Rows are ordered by region_id, so the first id beyond Max_Regions means no later
                ' row fits, and the loop ends.
                If reg_id > Max_Regions Then Exit While
                ' Concatenating with "" turns a Null description into an empty string.
                RegDesc(reg_id) = "" & rs.Fields("description").Value
                rs.MoveNext()
            End While
            rs.Close()
        End With
        Exit Sub
err_Refresh_RegDesc:
        show_err(Err.Description)
        Resume Next
    End Sub

    Public Sub Main_Process()
        On Error GoTo err_Main_Process
        Dim Check_Count As UInteger
        Dim Th_Name As UInteger
        Dim next_day(255) As Date
        Dim RegCount As Integer

        ' This value, in milliseconds, is the pause Thread.Sleep takes between passes of the loop.
        RegCount = TIMER_START_DELAY   'Timer


        TimerCount = 0

        For Th_Name = 0 To 254
            next_day(Th_Name) = Today
        Next

        While Shutdown_Flag = False
            Dim DirName As String = ""
            ' Dir returns the first file name in the Commands folder or an empty string, so
            ' command files run only when some exist and FileRead is False.
            If FileRead = False Then
                DirName = Dir(LocalPath & "\Commands\*.*")
                If Len(DirName) > 0 Then Exec_CMDs()
            End If
            ' Each pass runs the database commands and then the screen refresh before it sleeps.
            Exec_dbCMDs()
            Process2()
            Thread.Sleep(RegCount)
        End While
        Exit Sub
err_Main_Process:
        errName = "err_Main_Process"
        show_err("Main_Process:  (" & Check_Count & "):  " & Err.Description)
        ' Resume Next keeps the loop alive after an error in any step.
        Resume Next
    End Sub

    Private Sub Process2()

        On Error GoTo Err_Process2
        Dim x As Short
        Dim Stgs As String = ""
        Dim Cmnt1 As String = ""
        Dim Cmnt2 As String = ""
        Dim Cmnt3 As String = ""
        Dim Cmnt4 As String = ""
        Dim Cmnt5 As String = ""
        Dim Cmnt6 As String = ""

        Write_Out = True

        ' The door count is checked only when TimerCount passes 100, which happens once every 101
        ' passes. If Features.Doors is 32 and DoorCount returns 33, the event is logged and the
        ' driver shuts down.
        TimerCount = CShort(TimerCount + 1)
        If TimerCount > 100 Then
            ReaderCount = CShort(DoorCount())
            If ReaderCount > Features.Doors Then
                Cmnt6 = Driver_ID & ""
                I_logevent("", Cmnt6, "HS003", "", 103, "License Exceeded")
                Add_List("License Exceeded:  You've exceeded the maximum allowed sub-controllers for this license.  Reader License=" & Features.Doors & "  ReaderCount=" & ReaderCount)
                Shutdown()
            End If
            TimerCount = 0
        End If

        If Write_Out = True Then Scrn_Driver(CShort(Driver_ID))

        ' Process_Online_Flag stays True while the 255 controller slots are scanned. Online_Count
        ' ends as the number whose Status is 1.
        Process_Online_Flag = True
        Online_Count = 0
        For x = 0 To 254
            If Controller(x).Status = 1 Then
                Online_Count = CShort(Online_Count + 1)
                Scrn_Controller(x)
            End If
        Next x
        Process_Online_Flag = False
        Exit Sub
Err_Process2:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Each controller has 32 lock slots and c is 1-based, so c = 2 with l = 5 gives 37.
    ''' </summary>
    Public Function LockNum(c As Short, l As Short) As UInteger
        LockNum = CUInt(32 * (c - 1) + l)
    End Function

    ''' <summary>
    ''' Returns the lock's 1–32 position within its controller: n = 37 gives 5, and n = 64 gives 32,
    ''' not 0.
    ''' </summary>
    Public Function LockAdrN(n As Short) As UInteger
        Dim a As String
        Dim xx As UInteger
        If n Mod 32 = 0 Then
            a = (n \ 32) & "." & 32
            xx = 32
        Else
            a = (1 + n \ 32) & "." & n Mod 32
            xx = CUInt(n Mod 32)
        End If
        LockAdrN = xx
    End Function

    ''' <summary>
    ''' Inverse of LockNum as a string: n = 37 gives "2.5", and n = 64 gives "2.32", because a
    ''' multiple of 32 is the last lock of the previous block.
    ''' </summary>
    Public Function LockAdr(n As Short) As String
        Dim a As String
        If n Mod 32 = 0 Then
            a = (n \ 32) & "." & 32
        Else
            a = (1 + n \ 32) & "." & n Mod 32
        End If
        LockAdr = a
    End Function

    Public Sub Start_Main()

        On Error GoTo err_Main
        Dim tmp As String = ""
        Dim dev As String = ""

        ' The system file must be initialised before any ReadSys1 call below.
        IS2_Lib.init() 'call system file

        tmp = IS2_Lib.ReadSys1("OS", "LocalPath")
        SQL_Server = CShort(Val("0" & IS2_Lib.ReadSys1("OS", "SQL_Server")))
        SQL_AppRole = CInt(Val("0" & IS2_Lib.ReadSys1("OS", "SQL_AppRole")))
        DB_AppName = IS2_Lib.ReadSys1("OS", "Database_AppName")
        ' Stored passwords are decoded with xKeyShow before use.
        DB_AppPassword = IS2_Lib.xKeyShow(IS2_Lib.ReadSys1("OS", "Database_AppPassword"), "KEY_PLACEHOLDER")

        'Retrieve SQL userid and password only if the SQL_Server variable is set.
        If SQL_Server <> 0 Then
            DB_UserName = IS2_Lib.ReadSys1("OS", "Database_UserName")
            DB_Password = IS2_Lib.ReadSys1("OS", "Database_Passwordn")
            DB_Password = IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER")
        Else
            DB_UserName = ""
            DB_Password = ""
        End If
        ' The library receives the same SQL_Server flag so its own database access matches.
        IS2_Lib.SQL_Server = SQL_Server
        DB_Timeout = CInt(Val("0" & IS2_Lib.ReadSys1("OS", "Database_Timeout")))
        UK_Date = CShort(Val("0" & IS2_Lib.ReadSys1("OS", "UK_Date")))

        Add_List("About to Start Bosch Instance")
        ' The handler and timer are set up before Start, so events raised as soon as the manager
        ' starts are queued and drained.
        AddHandler DMPManager.Instance.EventAvailable, AddressOf HandleISEvent

        ' Create RemoteEventHandler Callback
        _tcb = AddressOf EventHandlerTimerFunction

        ' Create Polling Timer
        _eventTimer = New Timer(_tcb, Nothing, TIMER_START_DELAY, EVENT_CHECK_INTERVAL)
        DMPManager.Instance.Start()
        Add_List("Finished Bosch Instance")
        Exit Sub
err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description)
        Resume Next
    End Sub

    Public Sub err_Log(msg As String)
        ' Nothing is written unless Debug_Mode is positive. The log file is appended to if it
        ' exists and created otherwise.
        If Debug_Mode > 0 Then
            GMT = Get_GMT()
            Dim FNum As Short
            FNum = CShort(FreeFile())
            If Len(Dir(LocalPath & "\errors.log")) > 0 Then
                FileOpen(FNum, LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(FNum, LocalPath & "\errors.log", OpenMode.Output)
            End If
            Dim sTime As String
            ' When ZULU_Time is set, the timestamp is shifted by GMT seconds from local time.
            If ZULU_Time = 0 Then
                sTime = "" & Now
            Else
                sTime = DateAdd(DateInterval.Second, -GMT, Now).ToString()
            End If
            PrintLine(FNum, sTime & ":  " & msg)
            FileClose(FNum)
        End If
    End Sub

    Public Function MBOX(p As String, Optional ByVal b As Short = 0, Optional ByVal t As String = "", Optional ByVal h As String = "", Optional ByVal c As Short = 0) As Short
        'Converted to .net compat
        Dim rply As Short
        Dim tmr As String = ""
        MBOX = 0
        ' A message box appears only when OS.Display_MCS is set; otherwise the reply stays 0.
        If OS.Display_MCS Then
            rply = CShort(MsgBox(p, b, t))
        End If
        Return rply
    End Function

#Region "Event Handling"
    Private Sub HandleISEvent(sender As Object, msg As ISMessageArgs)
        ' The callback only enqueues under the lock; the timer callback does all the processing.
        SyncLock _eventLock
            _eventQueue.Enqueue(msg.message)
        End SyncLock
    End Sub

    Public Sub EventHandlerTimerFunction(randomObject As Object)
        ' If a previous tick is still draining, this tick returns at once, so events are processed
        ' by one thread in queue order.
        SyncLock _eventLock
            If _eventProcessing Then Return
            _eventProcessing = True
        End SyncLock
        Dim msg As ISMessage
        Try
            While _eventQueue.Any()
                ' an event is available
                SyncLock (_eventLock)
                    'dequeue the event
                    msg = _eventQueue.Dequeue()
                End SyncLock
                ' ProcessISEvent runs outside the lock, so the manager can keep enqueueing while
                ' an event is handled.
                ProcessISEvent(msg)
            End While
        Catch ex As Exception
            ' An exception ends this drain; messages still queued wait for the next tick.
            Logger.Instance.LogException(ISLoggingLevel.Errors, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb EventHandlerTimerFunction ", "", ex)
        Finally
            msg = Nothing
            SyncLock _eventLock
                ' The flag is cleared in Finally so a failed drain does not block later ticks.
                _eventProcessing = False
            End SyncLock
        End Try
    End Sub
#End Region

    Public Sub Translate_Event_New(ByRef ADR As String, ByRef PT As String, ByVal Event_ID As String, ByVal Datey As String, ByVal area As String, ByVal p1 As String, ByVal p2 As String, ByVal p3 As String)
        ' ADR and PT are ByRef and are rewritten for the caller. yy keeps the first two
        ' dot-separated parts of the address.
        On Error Resume Next
        Dim xx As String()
        Dim yy As String
        Dim Chk As Integer
        xx = Split(ADR, ".")
        yy = xx(0) & "." & xx(1)
        Chk = 0
        Dim reg As UInteger = 0
        ' The first two characters of Event_ID choose how the address and point text are rebuilt.
        Select Case Left(Event_ID, 2)
            Case "SA"
                ' PT defaults to "Area=n" and is replaced by the secured area's description when a
                ' row exists.
                area = Val("0" & p1)
                PT = "Area=" & Val(area)
                Dim rst As Recordset
                rst = New Recordset
                rst.ActiveConnection = m_cnr.DB_Hardware
                rst.CursorType = CursorTypeEnum.adOpenForwardOnly
                rst.LockType = LockTypeEnum.adLockOptimistic
                rst.CursorLocation = CursorLocationEnum.adUseClient
                rst.Open(IS2_Lib.TSQL("select * from secured_areas where address = '" & Replace(yy, "'", "''") & "' and id =" & area))
                If rst.EOF = False Then
                    PT = "" & rst.Fields("description").Value
                End If
                rst.Close()

                ' The last three characters give the state: 1 writes "Y" and 2 writes "N" at the
                ' area's 1-based position in that controller's Areas_Status. For example, with ADR
                ' "1.4.x", event "SA001" and p1 "3", character 3 of Controller(4).Areas_Status
                ' becomes "Y".
                Select Case Val("0" & Right(Event_ID, 3))
                    Case 1
                        Mid(Controller(CInt(Val("0" & xx(1)))).Areas_Status, CInt(Val("0" & area)), 1) = "Y"
                    Case 2
                        Mid(Controller(CInt(Val("0" & xx(1)))).Areas_Status, CInt(Val("0" & area)), 1) = "N"
                End Select
            Case "RO"
                ' Readers are numbered from p1 + 1, so p1 "0" on "1.4" gives "1.4.3.R1". An entry
                ' in the Readers section of the ini file can remap it, for example to "1.4.3.R6".
                ADR = yy & ".3.R" & (p1 + 1)
                Dim rd_id As Integer = CInt(Val("0" & IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", "Readers", ADR)))
                Select Case rd_id
                    Case Is > 0
                        ADR = Replace(ADR, ".R" & (p1 + 1), ".R" & rd_id)
                End Select
                ' Only user IDs from 1 to 2002 are resolved to a name within the reader's region;
                ' any other value clears PT.
                Select Case Val("0" & p2)
                    Case 1 To 2002
                        reg = CUInt(m_data.Region_Return(ADR))
                        PT = "UserID=" & Val(p2)
                        PT = IS2_Lib.R_Bosch(CInt(reg), CInt(Val(p2)), "Name") & " (" & PT & ")"
                    Case Else
                        PT = ""
                End Select
            Case "BH"
                ' Padding with "000" lets short IDs yield a three-character code. Only the listed
                ' codes move the address to the input point.
                Select Case Val("0" & Right("000" & Event_ID, 3))
                    Case 13, 14, 15, 19, 23
                        ADR = yy & ".0.I" & Val("0" & p1)
                End Select
            Case "II"
                ADR = yy & ".0.I" & Val("0" & p1)
            Case "IO"
                ADR = yy & ".0.I" & Val("0" & p1)
            Case "OO"
                ' Output events use the ".1.O" branch, while input events use ".0.I".
                ADR = yy & ".1.O" & Val("0" & p1)
        End Select
    End Sub

End Module
