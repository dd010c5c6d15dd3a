' Starts the key service by loading database and regional settings, subscribing to the KeySystems
' manager's events, and starting a timer that works through those events off the manager's thread.
' HandleISEvent only enqueues messages under _eventLock. EventHandlerTimerFunction dequeues them
' one at a time, passes each to ProcessISEvent, and then scans online controllers for assets left
' out past their alarm time. Process2 refreshes the driver and controller screens and periodically
' checks the reader count against the license, and Process_Evt_Files replays queued .alm and .evt
' files into the event log. The lock helpers convert between sequential lock numbers and
' controller.lock addresses, with 32 locks per controller.
Imports System.Threading
Imports System.IO
Imports KeySystemsInterface
Imports IS2000Common

Imports System.ServiceProcess
Imports ADODB
Imports Microsoft.VisualBasic.DateAndTime
Partial Module CommandProcessor

    'Database Stuff

    'Controller Variable

    Private Sub Process2()

        On Error GoTo err_process2

        Dim i As Short
        Dim lic_err As String = ""

        Write_Out = True
        ' TimerCount counts calls, so the license is rechecked only once every 101 calls, after
        ' which the counter resets to zero.
        TimerCount = TimerCount + 1
        If TimerCount > 100 Then
            ReaderCount = DoorCount()
            If ReaderCount > Features.Doors Then
                lic_err = Driver_ID
                I_logevent("", lic_err, "HS003", "", 103, "License Exceeded")
                Add_List("License Exceeded:  You've exceeded the maximum allowed sub-controllers for this license.  Reader License=" & Features.Doors & "  ReaderCount=" & ReaderCount)
                ' Exceeding the licensed door count logs HS003 and shuts the service down.
                Shutdown()
            End If
            TimerCount = 0
        End If

        If Write_Out = True Then
            Scrn_Driver(Driver_ID)
        End If
        ' Process_Online_Flag brackets the scan of all 255 controller slots, and Online_Count ends
        ' up as the number of slots with Status 1.
        Process_Online_Flag = True
        Online_Count = 0
        For i = 0 To 254
            If Controller(i).Status = 1 Then
                Online_Count = Online_Count + 1
                Scrn_Controller(i)
            End If
        Next i
        Process_Online_Flag = False
        Exit Sub
err_process2:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        ' Resume Next logs the error and continues at the following statement, so one failing
        ' controller does not stop the scan.
        Resume Next
    End Sub

    Public Function LockNum(ByVal c As Short, ByVal l As Short) As UInteger

        ' Controller c and lock l (1 to 32) map to one sequential number; for example, c=2 and l=5
        ' gives 32*1+5=37.
        LockNum = 32 * (c - 1) + l

    End Function

    ''' <summary>
    ''' Returns only the lock position within its controller, from 1 to 32, so multiples of 32 give
    ''' 32 rather than 0; for example, 64 gives 32 and 37 gives 5.
    ''' </summary>
    Public Function LockAdrN(ByVal n As Short) As UInteger
        Dim tmp As String
        Dim a As UInteger

        If n Mod 32 = 0 Then
            tmp = n \ 32 & ".32"
            a = 32
        Else
            tmp = (1 + n \ 32) & "." & n Mod 32
            a = n Mod 32
        End If
        LockAdrN = a

    End Function

    ''' <summary>
    ''' Reverses LockNum as a "controller.lock" string, so 37 gives "2.5" and 64 gives "2.32",
    ''' because the last lock of each controller is a multiple of 32.
    ''' </summary>
    Public Function LockAdr(ByVal n As Short) As String
        Dim tmp As String

        If n Mod 32 = 0 Then
            tmp = n \ 32 & ".32"
        Else
            tmp = (1 + n \ 32) & "." & n Mod 32
        End If
        LockAdr = tmp

    End Function

    Public Sub Start_Main()

        On Error GoTo err_Main

        IS2_Lib.init()
        IS2_Lib.ReadSys1("OS", "LocalPath")

        'Setup Database Connection
        SQL_Server = Val("0" & IS2_Lib.ReadSys1("OS", "SQL_Server"))
        ' Prefixing "0" makes Val return 0 for a missing setting, so absent flags read as off.
        SQL_AppRole = Val("0" & IS2_Lib.ReadSys1("OS", "SQL_AppRole"))
        DB_AppName = IS2_Lib.ReadSys1("OS", "Database_AppName")
        DB_AppPassword = IS2_Lib.xKeyShow(IS2_Lib.ReadSys1("OS", "Database_AppPassword"), "KEY_PLACEHOLDER")
        ' With SQL_Server at 0 no user name or password is kept; otherwise both are read, and the
        ' password is passed through xKeyShow before use.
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

        Add_List("About to Start Key Instance")

        Dim ksm = KeySystemsInterface.KeySystemManager.Instance
        ' The handler is attached before ksm.Start, so events raised once the manager runs reach
        ' the queue; the timer fires first after TIMER_START_DELAY and then every
        ' EVENT_CHECK_INTERVAL.
        AddHandler ksm.EventAvailable, AddressOf HandleISEvent
        _eventTimerCallback = AddressOf EventHandlerTimerFunction
        _eventTimer = New Timer(_eventTimerCallback, Nothing, TIMER_START_DELAY, EVENT_CHECK_INTERVAL)

        ksm.Start()
        Add_List("Finished Key Instance")

        Exit Sub
err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description)
        Resume Next
    End Sub
    Public Sub Process_Evt_Files()

        On Error GoTo err_Process_Evt_Files

        Dim a As String = ""
        Dim i As Short
        Dim e(5) As String

        ' Process_Flag guards against re-entry, so a call made while a pass is running returns
        ' without doing anything.
        If Process_Flag = False Then
            Process_Flag = True

            ' Event files are replayed only when StandAlone_Mode is 0, and all .alm files are
            ' handled before any .evt files.
            If StandAlone_Mode = 0 Then
                a = Dir(LocalPath & "\Events\*.alm", vbNormal)
                If Len(a) > 0 Then
                    While Len(a) > 0
                        For i = 0 To 5
                            e(i) = ""
                            ' Each file is read as an [OS] section with keys 0 to 5, the layout
                            ' WriteEventToFile produces, and the values become the six I_logevent
                            ' arguments, with key 4 converted to a number.
                            e(i) = IS2_Lib.read_info(LocalPath & "\Events\" & a, "OS", i)
                        Next i
                        I_logevent(e(0), e(1), e(2), e(3), Val("0" & e(4)), e(5))
                        ' A file is deleted only when logging succeeded, so a file that failed
                        ' stays in the folder to be retried on a later pass.
                        If Data_Error = False Then
                            Kill(LocalPath & "\Events\" & a)
                        End If
                        ' Dir() with no arguments continues the same wildcard search and returns
                        ' an empty string when no files remain.
                        a = Dir()
                    End While
                End If
                a = Dir(LocalPath & "\Events\*.evt", vbNormal)
                If Len(a) > 0 Then
                    While Len(a) > 0
                        For i = 0 To 5
                            e(i) = ""
                            e(i) = IS2_Lib.read_info(LocalPath & "\Events\" & a, "OS", i)
                        Next i
                        I_logevent(e(0), e(1), e(2), e(3), Val("0" & e(4)), e(5))
                        If Data_Error = False Then
                            Kill(LocalPath & "\Events\" & a)
                        End If
                        a = Dir()
                    End While
                End If
            End If
            Process_Flag = False
        End If

        Exit Sub

err_Process_Evt_Files:
        errName = "err_Process_Evt_Files"
        show_err("Process_Evt_Files:  " & Err.Description)
        Resume Next

    End Sub

    Public Sub Request_IO(ByVal cc As UInteger)

        On Error GoTo err_request_io

        Exit Sub

err_request_io:
        errName = "err_request_io"
        show_err("Request_IO:  " & Err.Description)
        Resume Next

    End Sub

    Public Sub err_Log(ByVal msg As String)
        Dim a As Short
        Dim tmp As String

        ' Errors are written only when Debug_Mode is above zero; the log is appended to if it
        ' exists and created otherwise.
        If Debug_Mode > 0 Then
            GmtOffset = Get_GMT()
            a = FreeFile()
            If Len(Dir(LocalPath & "\errors.log")) > 0 Then
                FileOpen(a, LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(a, LocalPath & "\errors.log", OpenMode.Output)
            End If
            ' With ZULU_Time set, the timestamp is shifted from local time by minus GmtOffset
            ' seconds.
            If ZULU_Time = False Then
                tmp = Now
            Else
                tmp = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString()
            End If
            PrintLine(a, tmp & ":  " & msg)
            FileClose(a)
        End If
    End Sub

    ''' <summary>
    ''' Shows a message box only when Display_MCS is true and otherwise returns 0 without prompting;
    ''' the h and c arguments are not read.
    ''' </summary>
    Public Function MBOX(ByVal p As String, Optional ByVal b As Short = 0, Optional ByVal t As String = "", Optional ByVal h As String = "", Optional ByVal c As Short = 0) As Short
        Dim tmp As Short = 0

        If Display_MCS = True Then
            tmp = MsgBox(p, b, t)
        End If

        Return tmp
    End Function
    ''' <summary>
    ''' Overwrites filePath with an [OS] section holding keys 0 to 5, the format Process_Evt_Files
    ''' reads back.
    ''' </summary>
    Private Sub WriteEventToFile(filePath As String, a As String, b As String, c As String, d As String, e As String, f As String)
        Using writer As New StreamWriter(filePath)
            writer.WriteLine("[OS]")
            writer.WriteLine("0=" & a)
            writer.WriteLine("1=" & b)
            writer.WriteLine("2=" & c)
            writer.WriteLine("3=" & d)
            writer.WriteLine("4=" & e)
            writer.WriteLine("5=" & f)
            writer.WriteLine()
        End Using
    End Sub

    Private Sub HandleISEvent(ByVal sender As Object, ByVal msg As ISMessageArgs)
        ' Called by the KeySystems Manager - just queue the event.
        SyncLock (_eventLock)
            ' Only the message text is queued, so the manager's callback returns quickly.
            _eventQueue.Enqueue(msg.message)
        End SyncLock
    End Sub

    Public Sub EventHandlerTimerFunction(ByVal randomObject As Object)
        ' Dequeues events and processes them - keeps the KeySystems Manager out of our way.  Note that the KeySystems
        ' Manager also uses a Timer - processing events in its callback thread prevents it from processing keys and
        ' I/O inputs.
        If _eventProcessing Then Return
        Dim kmEvent As ISMessage
        Dim x As UInteger
        Dim y As UInteger
        Dim name As String
        SyncLock (_eventLock)
            ' The flag is checked again inside the lock so that only one timer callback processes
            ' at a time; the unlocked check above is only a cheap early exit.
            If _eventProcessing Then Return
            _eventProcessing = True
        End SyncLock
        Try
            ' This idiom avoids having to lock over the call to ProcessISEvents, which would in theory lock the queue
            ' for the duration of (potential multiple) calls to AddEvent.  By enclosing the Dequeue in a lock and only 
            ' reading one value at a time for processing (in a separate lock), we ensure that each lock object is 
            ' available for adding new events the whole time we're processing existing events.
            While True
                SyncLock (_eventLock)
                    ' Leaves the loop when the queue is empty, so events added during processing
                    ' are still handled in the same pass.
                    If Not _eventQueue.Any() Then Exit While
                    kmEvent = _eventQueue.Dequeue()
                End SyncLock

                ProcessISEvent(kmEvent)
            End While

            For x = 0 To 254
                ' Only online controllers with a nonzero alarm time and an asset string are
                ' scanned, and each character of Assets is one asset slot.
                If Controller(x).Status = 1 And Controller(x).Alarm_Time > 0 AndAlso Controller(x).Assets <> "" Then
                    For y = 1 To Len(Controller(x).Assets)
                        ' A slot alarms when it has a check date, its state character is 2, it has
                        ' not been reported, and at least Alarm_Time minutes have passed since the
                        ' check date; for example, Alarm_Time 30 with a check date 31 minutes ago
                        ' triggers it.
                        If Controller(x).CheckDate(y) <> "" AndAlso (Mid(Controller(x).Assets, y, 1) = 2 And Controller(x).Alarm_Reported(y) = False And DateDiff("n", Controller(x).CheckDate(y), Now) >= Controller(x).Alarm_Time) Then
                            ' Marking the slot reported first prevents a repeat RO063 on every
                            ' timer tick.
                            Controller(x).Alarm_Reported(y) = True
                            Write_Info("Status_Controllers", "Assets", Controller(x).Assets, "\Status\Controller" & Right("000" & x, 3))
                            name = IS2_Lib.read_info("\Status\Controller" & Right("000" & x, 3), "Status_Controllers", "CardID" & y)

                            ' The source is written as Driver_ID.controller.slot.A plus the slot
                            ' number, and the log type comes from the RO063 event description.
                            I_logevent("0", Driver_ID & "." & x & "." & y & ".A" & y, "RO063", name, Val("0" & r_event_desc("RO063", "Log_Type")), "")
                        End If
                    Next y
                End If
            Next x

        Catch ex As Exception

            Logger.Instance.LogException(Enums.ISLoggingLevel.Low,
               DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb EventHandlerTimerFunction ", "", ex)
        Finally
            kmEvent = Nothing
            SyncLock (_eventLock)
                ' Clearing the flag in Finally, under the lock, keeps an exception from leaving
                ' later timer callbacks permanently skipped.
                _eventProcessing = False
            End SyncLock
        End Try
    End Sub

End Module
