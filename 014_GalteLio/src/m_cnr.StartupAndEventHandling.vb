' Reads startup settings through the IS2_Lib library object, then wires up the VELDADEX event
' flow. Incoming messages are only queued by HandleISEvent, and a periodic timer drains the queue
' into ProcessISEvent. _eventLock guards both _eventQueue and the _eventProcessing flag shared by
' those two methods. Process_Evt_Files separately imports .alm and .evt files from the Events
' folder into I_logevent. err_Log and MBOX write to an error log and show message boxes, each only
' when its mode flag is set.
Imports System.Threading
Imports VELDADEXInterface
Imports VELDADEXInterface.VELDADEXTypes
Imports IS2000Common.Enums
Imports IS2000Common.BaseClass
Imports IS2000Common


Partial Module m_cnr

    ' Define variables

    'SQL Environment variables

    ' File path

    'SQL authentication

    Public Sub Start_Main()
        ' Any failing step goes to show_err and then resumes at the next statement, so startup
        ' runs to the end even when a setting cannot be read.
        On Error GoTo err_Main
        Dim dir As String
        Dim crypt As String

        dir = ""
        crypt = ""

        ' IS2_Lib must be created and initialised before any readsys2 call below uses it.
        IS2_Lib = CreateObject("IS2000_Library.LibFunctions")
        IS2_Lib.init()

        ' Reads the system file
        LocalPath = IS2_Lib.readsys2("OS", "LocalPath")

        ' SQL Environment variables
        SQL_Server = Val("0" & IS2_Lib.readsys2("OS", "SQL_Server"))
        ' Prefixing "0" lets Val turn a missing setting into 0, while "1" becomes "01", which is
        ' 1.
        SQL_AppRole = Val("0" & IS2_Lib.readsys2("OS", "SQL_AppRole"))
        DB_AppName = IS2_Lib.ReadSys2("OS", "Database_AppName")
        DB_AppPassword = IS2_Lib.xKeyShow(IS2_Lib.ReadSys2("OS", "Database_AppPassword"), "KEY_PLACEHOLDER")

        ' A SQL_Server value of 0 matches False and leaves the credentials blank; any nonzero
        ' value reads the user name and password from the system file.
        Select Case SQL_Server
            Case False
                DB_UserName = ""
                DB_Password = ""
            Case Else
                DB_UserName = IS2_Lib.readsys2("OS", "Database_UserName")
                DB_Password = IS2_Lib.readsys2("OS", "Database_Passwordn")
                DB_Password = IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER")
        End Select

        IS2_Lib.SQL_Server = SQL_Server

        DB_Timeout = Val("0" & IS2_Lib.readsys2("OS", "Database_Timeout"))

        UK_Date = Val("0" & IS2_Lib.readsys2("OS", "UK_Date"))

        Add_List("About to Start Axis Instance")

        'Start VELDADEX axis subsystem
        ' Setting up event handler, need to run this on another thread so the Start method can finish
        AddHandler VELDADEXManager.Instance.EventAvailable, AddressOf HandleISEvent

        _tcb = New TimerCallback(AddressOf EventHandlerTimerFunction)
        ' The handler and the timer are set up before Start, so messages raised during Start are
        ' queued and drained later. The first tick comes after TIMER_START_DELAY and later ticks
        ' come every EVENT_CHECK_INTERVAL.
        _eventTimer = New Timer(_tcb, Nothing, TIMER_START_DELAY, EVENT_CHECK_INTERVAL)
        VELDADEXManager.Instance.Start()

        Add_List("Finished Axis Instance")

        Exit Sub
err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description) : Resume Next
    End Sub


    'VELDADEX POSTED EVENTS

    Private Sub HandleISEvent(sender As Object, msg As ISMessageArgs)

        'lock the event queue as we access it
        SyncLock _eventLock
            ' The controller's event only enqueues. Handling happens on the timer thread, so
            ' VELDADEXManager.Start is not held up by message processing.
            _eventQueue.Enqueue(msg.message)
        End SyncLock

    End Sub

    ' This is called by the timer, it calls into ProcessISEvent when a new event is available
    ' No switching is necessary to check the event type as we know every event object coming here is ISMessageEvent
    Public Sub EventHandlerTimerFunction(randomObject As Object)
        ' If an earlier tick is still draining, this tick returns at once, so ProcessISEvent runs
        ' on only one thread at a time and keeps arrival order.
        SyncLock _eventLock
            If _eventProcessing Then Exit Sub
            _eventProcessing = True
        End SyncLock

        Try

            ' Any is checked outside the lock, so a message queued just after the loop ends waits
            ' for the next tick.
            While _eventQueue.Any()
                Dim event1 As ISMessage
                SyncLock _eventLock
                    'take the ISMessage from the queue (i.e. messages from VELDADEX) 
                    event1 = _eventQueue.Dequeue
                End SyncLock

                ' call the appropriate event handling code 
                ProcessISEvent(event1)
            End While

        Catch ex As Exception
            ' An exception stops draining for this tick; the failed message has already been
            ' dequeued, and the rest stay queued.
            Logger.Instance.LogException(ISLoggingLevel.Error, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller.vb EventHandlerTimerFunction ", "", ex)
        Finally

            ' Resetting the flag in Finally lets later ticks run even after an exception.
            SyncLock _eventLock
                _eventProcessing = False
            End SyncLock
        End Try
    End Sub


    Public Sub Process_Evt_Files()
        Dim Text, tx1, evx As String
        Dim index, iCount As Int16
        Dim rec() As String

        On Error GoTo err_Process_Evt_Files
        evx = ""

        ReDim rec(5)

        ' Process_Flag keeps a second call from re-entering; with Resume Next after errors,
        ' execution still reaches the reset below.
        If Process_Flag = False Then
            Process_Flag = True

            If StandAlone_Mode = 0 Then
                ' Dir with a pattern starts a listing, and Dir() with no arguments returns the
                ' next match or an empty string at the end.
                Text = Dir(LocalPath & "\Events\*.alm")
                If Len(Text) > 0 Then
                    While Len(Text) > 0
                        For index = 0 To 5
                            rec(index) = ""
                            ' Each file holds keys "0" to "5" in section "OS"; rec(4) is passed as
                            ' a number with the same "0" prefix.
                            rec(index) = IS2_Lib.read_info(LocalPath & "\Events\" & Text, "OS", "" & index)
                        Next
                        I_logevent(rec(0), rec(1), rec(2), rec(3), Val("0" + rec(4)), rec(5))
                        ' The file is deleted only when I_logevent left Data_Error False, so a
                        ' failed file is tried again on a later call.
                        If Data_Error = False Then Kill(LocalPath & "\Events\" & Text)
                        Text = Dir()
                    End While
                End If

                ' .alm files are always handled before .evt files.
                Text = Dir(LocalPath & "\Events\*.evt")
                If Len(Text) > 0 Then
                    While Len(Text) > 0
                        For index = 0 To 5
                            rec(index) = ""
                            rec(index) = IS2_Lib.read_info(LocalPath & "\Events\" & Text, "OS", "" & index)
                        Next
                        I_logevent(rec(0), rec(1), rec(2), rec(3), Val("0" + rec(4)), rec(5))
                        If Data_Error = False Then Kill(LocalPath & "\Events\" & Text)
                        Text = Dir()
                    End While
                End If
            End If

            Process_Flag = False
        End If
        Exit Sub

err_Process_Evt_Files:
        errName = "err_Process_Evt_Files"
        show_err("Process_Evt_Files:  " & Err.Description) : Resume Next

    End Sub


    Public Sub Request_IO(ByVal cc As UInt32)
        On Error GoTo err_request_io


        Exit Sub

err_request_io:
        errName = "err_request_io"
        show_err("Request_IO:  " & Err.Description) : Resume Next
    End Sub

    Public Sub err_Log(ByVal msg As String)

        Dim fnum As Int16
        Dim Text As String
        Dim Temp_Date As DateTime

        If Debug_Mode > 0 Then
            GMT = Get_GMT()

            fnum = FreeFile()

            ' Append is used when the log already exists; Output creates it otherwise.
            If Len(Dir(LocalPath & "\errors.log")) > 0 Then
                FileOpen(fnum, LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(fnum, LocalPath & "\errors.log", OpenMode.Output)
            End If

            If ZULU_Time = 0 Then
                Text = Now()
            Else
                ' With ZULU_Time set, GMT seconds are subtracted from local time, so a GMT of 3600
                ' logs a time one hour earlier.
                Temp_Date = DateAdd(DateInterval.Second, -GMT, Now())
                Text = Temp_Date.ToString
            End If

            PrintLine(fnum, Text & ":  " & msg)

            FileClose(fnum)
        End If
    End Sub

    Public Function MBOX(ByVal p As String, Optional ByVal b As Int16 = 0, Optional ByVal t As String = "", Optional ByVal h As String = "", Optional ByVal c As Int16 = 0) As Int16
        Dim test As String
        Dim rt As Int16

        test = ""
        rt = 0

        ' When Display_MCS is off, no box is shown and 0 is returned.
        If Display_MCS Then rt = MsgBox(p, b, t)

        Return (rt)

    End Function

End Module
